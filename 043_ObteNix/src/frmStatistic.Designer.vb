<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStatistic
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Button1 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblDMLinks As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblViewLinks As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label9 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label11 As DevComponents.DotNetBar.LabelX
    Friend WithEvents frameNodes As System.Windows.Forms.GroupBox
    Friend WithEvents lblDMNodes As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblViewNodes As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label6 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblEditor As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblProject As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblName As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label14 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label10 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label12 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblCreateTime As DevComponents.DotNetBar.LabelX
    Friend WithEvents lvwNodeTypeStat As System.Windows.Forms.ListView
    Friend WithEvents ColNodeTypes As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColNodesCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLinkTypes As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColLinksCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvwLinkTypeStat As System.Windows.Forms.ListView
    Friend WithEvents Label7 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblCheckOutMachine As DevComponents.DotNetBar.LabelX
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Button1 = New DevComponents.DotNetBar.ButtonX()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lvwLinkTypeStat = New System.Windows.Forms.ListView()
        Me.colLinkTypes = New System.Windows.Forms.ColumnHeader()
        Me.ColLinksCount = New System.Windows.Forms.ColumnHeader()
        Me.lblDMLinks = New DevComponents.DotNetBar.LabelX()
        Me.lblViewLinks = New DevComponents.DotNetBar.LabelX()
        Me.Label9 = New DevComponents.DotNetBar.LabelX()
        Me.Label11 = New DevComponents.DotNetBar.LabelX()
        Me.frameNodes = New System.Windows.Forms.GroupBox()
        Me.lvwNodeTypeStat = New System.Windows.Forms.ListView()
        Me.ColNodeTypes = New System.Windows.Forms.ColumnHeader()
        Me.ColNodesCount = New System.Windows.Forms.ColumnHeader()
        Me.lblDMNodes = New DevComponents.DotNetBar.LabelX()
        Me.lblViewNodes = New DevComponents.DotNetBar.LabelX()
        Me.Label1 = New DevComponents.DotNetBar.LabelX()
        Me.Label6 = New DevComponents.DotNetBar.LabelX()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lblEditor = New DevComponents.DotNetBar.LabelX()
        Me.lblProject = New DevComponents.DotNetBar.LabelX()
        Me.lblName = New DevComponents.DotNetBar.LabelX()
        Me.Label14 = New DevComponents.DotNetBar.LabelX()
        Me.Label10 = New DevComponents.DotNetBar.LabelX()
        Me.Label2 = New DevComponents.DotNetBar.LabelX()
        Me.Label12 = New DevComponents.DotNetBar.LabelX()
        Me.lblCreateTime = New DevComponents.DotNetBar.LabelX()
        Me.Label7 = New DevComponents.DotNetBar.LabelX()
        Me.lblCheckOutMachine = New DevComponents.DotNetBar.LabelX()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.GroupBox1.SuspendLayout()
        Me.frameNodes.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(414, 368)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(70, 20)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "OK"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lvwLinkTypeStat)
        Me.GroupBox1.Controls.Add(Me.lblDMLinks)
        Me.GroupBox1.Controls.Add(Me.lblViewLinks)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.ForeColor = System.Drawing.Color.Black
        Me.GroupBox1.Location = New System.Drawing.Point(254, 72)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(232, 288)
        Me.GroupBox1.TabIndex = 12
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "DesignLinks"
        '
        'lvwLinkTypeStat
        '
        Me.lvwLinkTypeStat.BackColor = System.Drawing.Color.White
        Me.lvwLinkTypeStat.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colLinkTypes, Me.ColLinksCount})
        Me.lvwLinkTypeStat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!)
        Me.lvwLinkTypeStat.FullRowSelect = True
        Me.lvwLinkTypeStat.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwLinkTypeStat.Location = New System.Drawing.Point(8, 61)
        Me.lvwLinkTypeStat.MultiSelect = False
        Me.lvwLinkTypeStat.Name = "lvwLinkTypeStat"
        Me.lvwLinkTypeStat.Size = New System.Drawing.Size(216, 219)
        Me.lvwLinkTypeStat.TabIndex = 24
        Me.lvwLinkTypeStat.UseCompatibleStateImageBehavior = False
        Me.lvwLinkTypeStat.View = System.Windows.Forms.View.Details
        '
        'colLinkTypes
        '
        Me.colLinkTypes.Text = "Link Type"
        Me.colLinkTypes.Width = 160
        '
        'ColLinksCount
        '
        Me.ColLinksCount.Text = "Counts"
        Me.ColLinksCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColLinksCount.Width = 40
        '
        'lblDMLinks
        '
        Me.lblDMLinks.AutoSize = True
        Me.lblDMLinks.ForeColor = System.Drawing.Color.Black
        Me.lblDMLinks.Location = New System.Drawing.Point(88, 40)
        Me.lblDMLinks.Name = "lblDMLinks"
        Me.lblDMLinks.Size = New System.Drawing.Size(45, 15)
        Me.lblDMLinks.TabIndex = 15
        Me.lblDMLinks.Text = "DMLinks"
        '
        'lblViewLinks
        '
        Me.lblViewLinks.AutoSize = True
        Me.lblViewLinks.ForeColor = System.Drawing.Color.Black
        Me.lblViewLinks.Location = New System.Drawing.Point(88, 24)
        Me.lblViewLinks.Name = "lblViewLinks"
        Me.lblViewLinks.Size = New System.Drawing.Size(52, 15)
        Me.lblViewLinks.TabIndex = 14
        Me.lblViewLinks.Text = "ViewLinks"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(10, 40)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(37, 15)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Native:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.Black
        Me.Label11.Location = New System.Drawing.Point(10, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(30, 15)
        Me.Label11.TabIndex = 11
        Me.Label11.Text = "Total:"
        '
        'frameNodes
        '
        Me.frameNodes.Controls.Add(Me.lvwNodeTypeStat)
        Me.frameNodes.Controls.Add(Me.lblDMNodes)
        Me.frameNodes.Controls.Add(Me.lblViewNodes)
        Me.frameNodes.Controls.Add(Me.Label1)
        Me.frameNodes.Controls.Add(Me.Label6)
        Me.frameNodes.ForeColor = System.Drawing.Color.Black
        Me.frameNodes.Location = New System.Drawing.Point(14, 72)
        Me.frameNodes.Name = "frameNodes"
        Me.frameNodes.Size = New System.Drawing.Size(232, 288)
        Me.frameNodes.TabIndex = 13
        Me.frameNodes.TabStop = False
        Me.frameNodes.Text = "DesignBlocks"
        '
        'lvwNodeTypeStat
        '
        Me.lvwNodeTypeStat.BackColor = System.Drawing.Color.White
        Me.lvwNodeTypeStat.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColNodeTypes, Me.ColNodesCount})
        Me.lvwNodeTypeStat.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!)
        Me.lvwNodeTypeStat.FullRowSelect = True
        Me.lvwNodeTypeStat.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwNodeTypeStat.Location = New System.Drawing.Point(8, 61)
        Me.lvwNodeTypeStat.MultiSelect = False
        Me.lvwNodeTypeStat.Name = "lvwNodeTypeStat"
        Me.lvwNodeTypeStat.Size = New System.Drawing.Size(216, 219)
        Me.lvwNodeTypeStat.TabIndex = 23
        Me.lvwNodeTypeStat.UseCompatibleStateImageBehavior = False
        Me.lvwNodeTypeStat.View = System.Windows.Forms.View.Details
        '
        'ColNodeTypes
        '
        Me.ColNodeTypes.Text = "Block Type "
        Me.ColNodeTypes.Width = 160
        '
        'ColNodesCount
        '
        Me.ColNodesCount.Text = "Counts"
        Me.ColNodesCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColNodesCount.Width = 40
        '
        'lblDMNodes
        '
        Me.lblDMNodes.AutoSize = True
        Me.lblDMNodes.ForeColor = System.Drawing.Color.Black
        Me.lblDMNodes.Location = New System.Drawing.Point(78, 40)
        Me.lblDMNodes.Name = "lblDMNodes"
        Me.lblDMNodes.Size = New System.Drawing.Size(54, 15)
        Me.lblDMNodes.TabIndex = 17
        Me.lblDMNodes.Text = "DMNodes:"
        '
        'lblViewNodes
        '
        Me.lblViewNodes.ForeColor = System.Drawing.Color.Black
        Me.lblViewNodes.Location = New System.Drawing.Point(78, 24)
        Me.lblViewNodes.Name = "lblViewNodes"
        Me.lblViewNodes.Size = New System.Drawing.Size(64, 16)
        Me.lblViewNodes.TabIndex = 15
        Me.lblViewNodes.Text = "ViewNodes"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Black
        Me.Label1.Location = New System.Drawing.Point(10, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(37, 15)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Native:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.Color.Black
        Me.Label6.Location = New System.Drawing.Point(10, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(30, 15)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Total:"
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblEditor
        '
        Me.lblEditor.AutoSize = True
        Me.lblEditor.ForeColor = System.Drawing.Color.Black
        Me.lblEditor.Location = New System.Drawing.Point(70, 34)
        Me.lblEditor.Name = "lblEditor"
        Me.lblEditor.Size = New System.Drawing.Size(35, 15)
        Me.lblEditor.TabIndex = 31
        Me.lblEditor.Text = "Name:"
        '
        'lblProject
        '
        Me.lblProject.AutoSize = True
        Me.lblProject.ForeColor = System.Drawing.Color.Black
        Me.lblProject.Location = New System.Drawing.Point(70, 52)
        Me.lblProject.Name = "lblProject"
        Me.lblProject.Size = New System.Drawing.Size(35, 15)
        Me.lblProject.TabIndex = 30
        Me.lblProject.Text = "Name:"
        '
        'lblName
        '
        Me.lblName.ForeColor = System.Drawing.Color.Black
        Me.lblName.Location = New System.Drawing.Point(70, 16)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(176, 16)
        Me.lblName.TabIndex = 29
        Me.lblName.Text = "Name:"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.Location = New System.Drawing.Point(254, 16)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(66, 15)
        Me.Label14.TabIndex = 28
        Me.Label14.Text = "Create Time:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(14, 34)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(37, 15)
        Me.Label10.TabIndex = 26
        Me.Label10.Text = "Editor :"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(14, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(38, 15)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Name :"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(14, 52)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(43, 15)
        Me.Label12.TabIndex = 27
        Me.Label12.Text = "Project :"
        '
        'lblCreateTime
        '
        Me.lblCreateTime.AutoSize = True
        Me.lblCreateTime.ForeColor = System.Drawing.Color.Black
        Me.lblCreateTime.Location = New System.Drawing.Point(334, 16)
        Me.lblCreateTime.Name = "lblCreateTime"
        Me.lblCreateTime.Size = New System.Drawing.Size(35, 15)
        Me.lblCreateTime.TabIndex = 32
        Me.lblCreateTime.Text = "Name:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.Black
        Me.Label7.Location = New System.Drawing.Point(254, 34)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(50, 15)
        Me.Label7.TabIndex = 33
        Me.Label7.Text = "Machine :"
        '
        'lblCheckOutMachine
        '
        Me.lblCheckOutMachine.AutoSize = True
        Me.lblCheckOutMachine.ForeColor = System.Drawing.Color.Black
        Me.lblCheckOutMachine.Location = New System.Drawing.Point(334, 34)
        Me.lblCheckOutMachine.Name = "lblCheckOutMachine"
        Me.lblCheckOutMachine.Size = New System.Drawing.Size(104, 15)
        Me.lblCheckOutMachine.TabIndex = 34
        Me.lblCheckOutMachine.Text = "lblCheckOutMachine"
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.Label2)
        Me.PanelEx1.Controls.Add(Me.lblCheckOutMachine)
        Me.PanelEx1.Controls.Add(Me.Button1)
        Me.PanelEx1.Controls.Add(Me.Label7)
        Me.PanelEx1.Controls.Add(Me.GroupBox1)
        Me.PanelEx1.Controls.Add(Me.lblEditor)
        Me.PanelEx1.Controls.Add(Me.frameNodes)
        Me.PanelEx1.Controls.Add(Me.lblProject)
        Me.PanelEx1.Controls.Add(Me.lblCreateTime)
        Me.PanelEx1.Controls.Add(Me.lblName)
        Me.PanelEx1.Controls.Add(Me.Label12)
        Me.PanelEx1.Controls.Add(Me.Label14)
        Me.PanelEx1.Controls.Add(Me.Label10)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(493, 398)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 35
        '
        'frmStatistic
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.Button1
        Me.ClientSize = New System.Drawing.Size(493, 398)
        Me.Controls.Add(Me.PanelEx1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStatistic"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DesignMap Statistics"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.frameNodes.ResumeLayout(False)
        Me.frameNodes.PerformLayout()
        Me.PanelEx1.ResumeLayout(False)
        Me.PanelEx1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
