Partial Class ObteNix
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents AddFlow1 As Lassalle.Flow.AddFlow
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents mnuObteNixContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ListTipPopupMenu As System.Windows.Forms.ContextMenuStrip
    Public WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents btnCollapseExpand As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ColType As System.Windows.Forms.ColumnHeader
    Friend WithEvents colGroupA As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDirection As System.Windows.Forms.ColumnHeader
    Friend WithEvents colGroupB As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lvwListTip As System.Windows.Forms.ListView
    Friend WithEvents colStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents treeContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents trvTip As System.Windows.Forms.TreeView
    Friend WithEvents grpBirdView As System.Windows.Forms.GroupBox
    Friend WithEvents lblBVClose As System.Windows.Forms.Label
    Friend WithEvents aflBirdView As Lassalle.Flow.AddFlow
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ObteNix))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lvwListTip = New System.Windows.Forms.ListView()
        Me.colStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColType = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colGroupA = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDirection = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colGroupB = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.treeContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnCollapseExpand = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.trvTip = New System.Windows.Forms.TreeView()
        Me.grpBirdView = New System.Windows.Forms.GroupBox()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.lblBVClose = New System.Windows.Forms.Label()
        Me.aflBirdView = New Lassalle.Flow.AddFlow()
        Me.AddFlow1 = New Lassalle.Flow.AddFlow()
        Me.mnuObteNixContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.ListTipPopupMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.grpBirdView.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.White
        Me.ImageList1.Images.SetKeyName(0, "b.warning.png")
        Me.ImageList1.Images.SetKeyName(1, "b.error.png")
        '
        'lvwListTip
        '
        Me.lvwListTip.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colStatus, Me.ColType, Me.colGroupA, Me.colDirection, Me.colGroupB})
        Me.lvwListTip.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lvwListTip.FullRowSelect = True
        Me.lvwListTip.GridLines = True
        Me.lvwListTip.LargeImageList = Me.ImageList1
        Me.lvwListTip.Location = New System.Drawing.Point(83, 45)
        Me.lvwListTip.Name = "lvwListTip"
        Me.lvwListTip.Scrollable = False
        Me.lvwListTip.ShowItemToolTips = True
        Me.lvwListTip.Size = New System.Drawing.Size(161, 42)
        Me.lvwListTip.SmallImageList = Me.ImageList1
        Me.lvwListTip.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwListTip.TabIndex = 3
        Me.lvwListTip.TileSize = New System.Drawing.Size(20, 20)
        Me.lvwListTip.UseCompatibleStateImageBehavior = False
        Me.lvwListTip.View = System.Windows.Forms.View.Details
        '
        'colStatus
        '
        Me.colStatus.Text = ""
        '
        'ColType
        '
        Me.ColType.Width = 39
        '
        'colGroupA
        '
        Me.colGroupA.Width = 67
        '
        'treeContextMenuStrip
        '
        Me.treeContextMenuStrip.Name = "treeContextMenuStrip"
        Me.treeContextMenuStrip.Size = New System.Drawing.Size(61, 4)
        '
        'btnCollapseExpand
        '
        Me.btnCollapseExpand.BackColor = System.Drawing.Color.Transparent
        Me.btnCollapseExpand.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlLight
        Me.btnCollapseExpand.FlatAppearance.BorderSize = 0
        Me.btnCollapseExpand.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCollapseExpand.ForeColor = System.Drawing.Color.Transparent
        Me.btnCollapseExpand.ImageKey = "ArrowsCollapse.bmp"
        Me.btnCollapseExpand.Location = New System.Drawing.Point(492, 159)
        Me.btnCollapseExpand.Name = "btnCollapseExpand"
        Me.btnCollapseExpand.Size = New System.Drawing.Size(3, 22)
        Me.btnCollapseExpand.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.btnCollapseExpand, "Expand/Collapse Browse Tree")
        Me.btnCollapseExpand.UseVisualStyleBackColor = True
        '
        'trvTip
        '
        Me.trvTip.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.trvTip.FullRowSelect = True
        Me.trvTip.Location = New System.Drawing.Point(235, 62)
        Me.trvTip.Name = "trvTip"
        Me.trvTip.Size = New System.Drawing.Size(284, 108)
        Me.trvTip.TabIndex = 3
        '
        'grpBirdView
        '
        Me.grpBirdView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpBirdView.BackColor = System.Drawing.Color.Cornsilk
        Me.grpBirdView.Controls.Add(Me.SplitContainer2)
        Me.grpBirdView.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.grpBirdView.Location = New System.Drawing.Point(434, 115)
        Me.grpBirdView.Name = "grpBirdView"
        Me.grpBirdView.Size = New System.Drawing.Size(206, 170)
        Me.grpBirdView.TabIndex = 2
        Me.grpBirdView.TabStop = False
        Me.grpBirdView.Visible = False
        '
        'SplitContainer2
        '
        Me.SplitContainer2.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.IsSplitterFixed = True
        Me.SplitContainer2.Location = New System.Drawing.Point(3, 16)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer2.Panel1.Controls.Add(Me.lblBVClose)
        Me.SplitContainer2.Panel1MinSize = 15
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer2.Panel2.Controls.Add(Me.aflBirdView)
        Me.SplitContainer2.Size = New System.Drawing.Size(200, 151)
        Me.SplitContainer2.SplitterDistance = 15
        Me.SplitContainer2.TabIndex = 7
        '
        'lblBVClose
        '
        Me.lblBVClose.AutoSize = True
        Me.lblBVClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblBVClose.Location = New System.Drawing.Point(186, 0)
        Me.lblBVClose.Name = "lblBVClose"
        Me.lblBVClose.Size = New System.Drawing.Size(14, 13)
        Me.lblBVClose.TabIndex = 2
        Me.lblBVClose.Text = "X"
        '
        'aflBirdView
        '
        Me.aflBirdView.AntiAliasing = False
        Me.aflBirdView.AutoScroll = True
        Me.aflBirdView.AutoScrollMinSize = New System.Drawing.Size(293, 273)
        Me.aflBirdView.BackColor = System.Drawing.Color.Cornsilk
        Me.aflBirdView.CanChangeDst = False
        Me.aflBirdView.CanChangeOrg = False
        Me.aflBirdView.CanDragScroll = False
        Me.aflBirdView.CanDrawLink = False
        Me.aflBirdView.CanDrawNode = False
        Me.aflBirdView.CanLabelEdit = False
        Me.aflBirdView.CanMultiLink = False
        Me.aflBirdView.CanReflexLink = False
        Me.aflBirdView.CanSizeNode = False
        Me.aflBirdView.CanStretchLink = False
        Me.aflBirdView.CanUndoRedo = False
        Me.aflBirdView.CausesValidation = False
        Me.aflBirdView.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.aflBirdView.CursorSetting = Lassalle.Flow.CursorSetting.Never
        Me.aflBirdView.CycleMode = Lassalle.Flow.CycleMode.FromLast
        Me.aflBirdView.DefNodeProp.BackMode = Lassalle.Flow.BackMode.Registration
        Me.aflBirdView.DefNodeProp.DrawColor = System.Drawing.Color.Black
        Me.aflBirdView.DefNodeProp.TextMargin = New System.Drawing.Size(4, 20)
        Me.aflBirdView.DefNodeProp.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
        Me.aflBirdView.DefNodeProp.XMoveable = False
        Me.aflBirdView.DefNodeProp.XSizeable = False
        Me.aflBirdView.DefNodeProp.YMoveable = False
        Me.aflBirdView.DefNodeProp.YSizeable = False
        Me.aflBirdView.DisplayHandles = False
        Me.aflBirdView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.aflBirdView.LinkCreationMode = Lassalle.Flow.LinkCreationMode.Free
        Me.aflBirdView.Location = New System.Drawing.Point(0, 0)
        Me.aflBirdView.Name = "aflBirdView"
        Me.aflBirdView.Size = New System.Drawing.Size(200, 132)
        Me.aflBirdView.SkipUndo = True
        Me.aflBirdView.TabIndex = 1
        '
        'AddFlow1
        '
        Me.AddFlow1.AllowDrop = True
        Me.AddFlow1.AntiAliasing = False
        Me.AddFlow1.AutoScroll = True
        Me.AddFlow1.AutoScrollMargin = New System.Drawing.Size(300, 300)
        Me.AddFlow1.AutoScrollMinSize = New System.Drawing.Size(160, 140)
        Me.AddFlow1.BackColor = System.Drawing.Color.White
        Me.AddFlow1.CanChangeDst = False
        Me.AddFlow1.CanChangeOrg = False
        Me.AddFlow1.CanDragScroll = False
        Me.AddFlow1.CanDrawNode = False
        Me.AddFlow1.CanLabelEdit = False
        Me.AddFlow1.CanMultiLink = False
        Me.AddFlow1.CanReflexLink = False
        Me.AddFlow1.CanSizeNode = False
        Me.AddFlow1.CanUndoRedo = False
        Me.AddFlow1.ContextMenuStrip = Me.mnuObteNixContext
        Me.AddFlow1.CursorSetting = Lassalle.Flow.CursorSetting.Never
        Me.AddFlow1.CycleMode = Lassalle.Flow.CycleMode.FromLast
        Me.AddFlow1.DefNodeProp.BackMode = Lassalle.Flow.BackMode.Registration
        Me.AddFlow1.DefNodeProp.DrawColor = System.Drawing.Color.Black
        Me.AddFlow1.DefNodeProp.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AddFlow1.DefNodeProp.ImagePosition = Lassalle.Flow.ImagePosition.Center
        Me.AddFlow1.DefNodeProp.TextMargin = New System.Drawing.Size(4, 20)
        Me.AddFlow1.DefNodeProp.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
        Me.AddFlow1.DefNodeProp.XMoveable = False
        Me.AddFlow1.DefNodeProp.XSizeable = False
        Me.AddFlow1.DefNodeProp.YMoveable = False
        Me.AddFlow1.DefNodeProp.YSizeable = False
        Me.AddFlow1.DisplayHandles = False
        Me.AddFlow1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AddFlow1.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AddFlow1.LinkCreationMode = Lassalle.Flow.LinkCreationMode.Free
        Me.AddFlow1.Location = New System.Drawing.Point(0, 0)
        Me.AddFlow1.Name = "AddFlow1"
        Me.AddFlow1.ScrollbarsDisplayMode = Lassalle.Flow.ScrollbarsDisplayMode.Display
        Me.AddFlow1.Size = New System.Drawing.Size(656, 339)
        Me.AddFlow1.SkipUndo = True
        Me.AddFlow1.TabIndex = 0
        '
        'mnuObteNixContext
        '
        Me.mnuObteNixContext.Name = "mnuObteNixContext"
        Me.mnuObteNixContext.Size = New System.Drawing.Size(61, 4)
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.BackColor = System.Drawing.SystemColors.ControlLight
        Me.SplitContainer1.Panel1.Controls.Add(Me.StatusLabel)
        Me.SplitContainer1.Panel1.Controls.Add(Me.AddFlow1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.trvTip)
        Me.SplitContainer1.Panel2Collapsed = True
        Me.SplitContainer1.Panel2MinSize = 0
        Me.SplitContainer1.Size = New System.Drawing.Size(656, 339)
        Me.SplitContainer1.SplitterDistance = 535
        Me.SplitContainer1.SplitterWidth = 3
        Me.SplitContainer1.TabIndex = 6
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.BackColor = System.Drawing.Color.White
        Me.StatusLabel.Location = New System.Drawing.Point(3, 0)
        Me.StatusLabel.MaximumSize = New System.Drawing.Size(500, 0)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(37, 13)
        Me.StatusLabel.TabIndex = 4
        Me.StatusLabel.Text = "Status"
        Me.StatusLabel.Visible = False
        '
        'ListTipPopupMenu
        '
        Me.ListTipPopupMenu.Name = "ListTipPopupMenu"
        Me.ListTipPopupMenu.Size = New System.Drawing.Size(61, 4)
        '
        'ObteNix
        '
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.btnCollapseExpand)
        Me.Controls.Add(Me.lvwListTip)
        Me.Controls.Add(Me.grpBirdView)
        Me.Name = "ObteNix"
        Me.Size = New System.Drawing.Size(656, 339)
        Me.grpBirdView.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
