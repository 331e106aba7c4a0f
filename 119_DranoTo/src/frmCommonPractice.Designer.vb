<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCommonPractice
#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCommonPractice))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(components)
		Me.trvCPM = New System.Windows.Forms.TreeView
		Me.Splitter1 = New System.Windows.Forms.Splitter
		Me.lstCPM = New System.Windows.Forms.ListView
		Me.btnFolder = New DevComponents.DotNetBar.ButtonItem
		Me.btnCPM = New DevComponents.DotNetBar.ButtonItem
		Me.ToolBar1 = New System.Windows.Forms.ToolBar
		Me.cmdOK = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdAddFolder = New System.Windows.Forms.Button
		Me.txtNewCPMName = New System.Windows.Forms.TextBox
		Me.DotNetBarManager1 = New DevComponents.DotNetBar.DotNetBarManager(Me.components)
		Me.DockSite1 = New DevComponents.DotNetBar.DockSite
		Me.DockSite2 = New DevComponents.DotNetBar.DockSite
		Me.DockSite3 = New DevComponents.DotNetBar.DockSite
		Me.DockSite4 = New DevComponents.DotNetBar.DockSite
		Me.ContextMenuBar1 = New DevComponents.DotNetBar.ContextMenuBar
		Me.mnuFolder = New DevComponents.DotNetBar.ButtonItem
		Me.mnuFolderAdd = New DevComponents.DotNetBar.ButtonItem
		CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'NotifyIcon1
		'
		Me.NotifyIcon1.Text = "NotifyIcon1"
		Me.NotifyIcon1.Visible = True
		'
		'trvCPM
		'
		Me.trvCPM.Dock = System.Windows.Forms.DockStyle.Left
		Me.trvCPM.HideSelection = False
		Me.trvCPM.HotTracking = True
		Me.trvCPM.Location = New System.Drawing.Point(0, 0)
		Me.trvCPM.Name = "trvCPM"
		Me.trvCPM.Size = New System.Drawing.Size(240, 416)
		Me.trvCPM.TabIndex = 1
		'
		'Splitter1
		'
		Me.Splitter1.Location = New System.Drawing.Point(240, 0)
		Me.Splitter1.Name = "Splitter1"
		Me.Splitter1.Size = New System.Drawing.Size(8, 416)
		Me.Splitter1.TabIndex = 13
		Me.Splitter1.TabStop = False
		'
		'lstCPM
		'
		Me.lstCPM.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lstCPM.FullRowSelect = True
		Me.lstCPM.HideSelection = False
		Me.lstCPM.Location = New System.Drawing.Point(248, 0)
		Me.lstCPM.MultiSelect = False
		Me.lstCPM.Name = "lstCPM"
		Me.lstCPM.Size = New System.Drawing.Size(330, 416)
		Me.lstCPM.TabIndex = 14
		Me.lstCPM.UseCompatibleStateImageBehavior = False
		Me.lstCPM.View = System.Windows.Forms.View.List
		'
		'btnFolder
		'
		Me.btnFolder.ImagePaddingHorizontal = 8
		Me.btnFolder.Name = "btnFolder"
		Me.btnFolder.Text = "Folder"
		'
		'btnCPM
		'
		Me.btnCPM.ImagePaddingHorizontal = 8
		Me.btnCPM.Name = "btnCPM"
		Me.btnCPM.Text = "CPM"
		'
		'ToolBar1
		'
		Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.ToolBar1.DropDownArrows = True
		Me.ToolBar1.Location = New System.Drawing.Point(248, 374)
		Me.ToolBar1.Name = "ToolBar1"
		Me.ToolBar1.ShowToolTips = True
		Me.ToolBar1.Size = New System.Drawing.Size(330, 42)
		Me.ToolBar1.TabIndex = 15
		'
		'cmdOK
		'
		Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.cmdOK.Location = New System.Drawing.Point(416, 388)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(70, 20)
		Me.cmdOK.TabIndex = 4
		Me.cmdOK.Text = "OK"
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.cmdCancel.Location = New System.Drawing.Point(496, 388)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(70, 20)
		Me.cmdCancel.TabIndex = 5
		Me.cmdCancel.Text = "Cancel"
		'
		'cmdAddFolder
		'
		Me.cmdAddFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAddFolder.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.cmdAddFolder.Location = New System.Drawing.Point(336, 388)
		Me.cmdAddFolder.Name = "cmdAddFolder"
		Me.cmdAddFolder.Size = New System.Drawing.Size(70, 20)
		Me.cmdAddFolder.TabIndex = 3
		Me.cmdAddFolder.Text = "New Folder"
		'
		'txtNewCPMName
		'
		Me.txtNewCPMName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtNewCPMName.Location = New System.Drawing.Point(248, 112)
		Me.txtNewCPMName.MaxLength = 32
		Me.txtNewCPMName.Name = "txtNewCPMName"
		Me.txtNewCPMName.Size = New System.Drawing.Size(328, 20)
		Me.txtNewCPMName.TabIndex = 2
		Me.txtNewCPMName.Visible = False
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
		Me.DotNetBarManager1.BottomDockSite = Nothing
		Me.DotNetBarManager1.DefinitionName = ""
		Me.DotNetBarManager1.LeftDockSite = Nothing
		Me.DotNetBarManager1.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
		Me.DotNetBarManager1.ParentForm = Me
		Me.DotNetBarManager1.RightDockSite = Nothing
		Me.DotNetBarManager1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
		Me.DotNetBarManager1.ToolbarBottomDockSite = Me.DockSite4
		Me.DotNetBarManager1.ToolbarLeftDockSite = Me.DockSite1
		Me.DotNetBarManager1.ToolbarRightDockSite = Me.DockSite2
		Me.DotNetBarManager1.ToolbarTopDockSite = Me.DockSite3
		Me.DotNetBarManager1.TopDockSite = Nothing
		'
		'DockSite1
		'
		Me.DockSite1.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite1.Dock = System.Windows.Forms.DockStyle.Left
		Me.DockSite1.Location = New System.Drawing.Point(0, 0)
		Me.DockSite1.Name = "DockSite1"
		Me.DockSite1.Size = New System.Drawing.Size(0, 416)
		Me.DockSite1.TabIndex = 16
		Me.DockSite1.TabStop = False
		'
		'DockSite2
		'
		Me.DockSite2.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite2.Dock = System.Windows.Forms.DockStyle.Right
		Me.DockSite2.Location = New System.Drawing.Point(578, 0)
		Me.DockSite2.Name = "DockSite2"
		Me.DockSite2.Size = New System.Drawing.Size(0, 416)
		Me.DockSite2.TabIndex = 17
		Me.DockSite2.TabStop = False
		'
		'DockSite3
		'
		Me.DockSite3.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite3.Dock = System.Windows.Forms.DockStyle.Top
		Me.DockSite3.Location = New System.Drawing.Point(0, 0)
		Me.DockSite3.Name = "DockSite3"
		Me.DockSite3.Size = New System.Drawing.Size(578, 0)
		Me.DockSite3.TabIndex = 18
		Me.DockSite3.TabStop = False
		'
		'DockSite4
		'
		Me.DockSite4.AccessibleRole = System.Windows.Forms.AccessibleRole.Window
		Me.DockSite4.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.DockSite4.Location = New System.Drawing.Point(0, 416)
		Me.DockSite4.Name = "DockSite4"
		Me.DockSite4.Size = New System.Drawing.Size(578, 0)
		Me.DockSite4.TabIndex = 19
		Me.DockSite4.TabStop = False
		'
		'ContextMenuBar1
		'
		Me.ContextMenuBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuFolder})
		Me.ContextMenuBar1.Location = New System.Drawing.Point(0, 0)
		Me.ContextMenuBar1.Name = "ContextMenuBar1"
		Me.ContextMenuBar1.Size = New System.Drawing.Size(150, 25)
		Me.ContextMenuBar1.Stretch = True
		Me.ContextMenuBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
		Me.ContextMenuBar1.TabIndex = 20
		Me.ContextMenuBar1.TabStop = False
		'
		'mnuFolder
		'
		Me.mnuFolder.AutoExpandOnClick = True
		Me.mnuFolder.GlobalName = "mnuFolder"
		Me.mnuFolder.ImagePaddingHorizontal = 8
		Me.mnuFolder.Name = "mnuFolder"
		Me.mnuFolder.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuFolderAdd})
		Me.mnuFolder.Text = "ButtonItem1"
		Me.mnuFolder.Visible = False
		'
		'mnuFolderAdd
		'
		Me.mnuFolderAdd.GlobalName = "mnuFolderAdd"
		Me.mnuFolderAdd.ImagePaddingHorizontal = 8
		Me.mnuFolderAdd.Name = "mnuFolderAdd"
		Me.mnuFolderAdd.Text = "Add Folder"
		'
		'frmCommonPractice
		'
		Me.AcceptButton = Me.cmdOK
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(578, 416)
		Me.Controls.Add(Me.ContextMenuBar1)
		Me.Controls.Add(Me.txtNewCPMName)
		Me.Controls.Add(Me.cmdAddFolder)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.ToolBar1)
		Me.Controls.Add(Me.lstCPM)
		Me.Controls.Add(Me.Splitter1)
		Me.Controls.Add(Me.trvCPM)
		Me.Controls.Add(Me.DockSite1)
		Me.Controls.Add(Me.DockSite2)
		Me.Controls.Add(Me.DockSite3)
		Me.Controls.Add(Me.DockSite4)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(10, 40)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmCommonPractice"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Manage CommonPractice Modules"
		CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
	Friend WithEvents btnFolder As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnCPM As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents lstCPM As System.Windows.Forms.ListView
	Friend WithEvents cmdAddFolder As System.Windows.Forms.Button
	Friend WithEvents txtNewCPMName As System.Windows.Forms.TextBox
	Friend WithEvents trvCPM As System.Windows.Forms.TreeView
    Friend WithEvents DotNetBarManager1 As DevComponents.DotNetBar.DotNetBarManager
    Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar
    Friend WithEvents mnuFolder As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents mnuFolderAdd As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents DockSite1 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite2 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite3 As DevComponents.DotNetBar.DockSite
    Friend WithEvents DockSite4 As DevComponents.DotNetBar.DockSite
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
#End Region 
End Class
