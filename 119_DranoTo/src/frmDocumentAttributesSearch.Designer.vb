<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDocumentAttributesSearch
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

    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdSearch As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents tabSetting As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents cmdDel As System.Windows.Forms.Button
    Friend WithEvents cmdOr As System.Windows.Forms.Button
    Friend WithEvents txtAttributeValue As System.Windows.Forms.TextBox
    Friend WithEvents cmdAnd As System.Windows.Forms.Button
    Friend WithEvents cboAttributes As System.Windows.Forms.ComboBox
    Friend WithEvents cboOperators As System.Windows.Forms.ComboBox
    Friend WithEvents lblProjectName As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtEditor As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents chkIncludeSubProjects As System.Windows.Forms.CheckBox
    Friend WithEvents tabResult As System.Windows.Forms.TabPage
    Friend WithEvents lvwContents As System.Windows.Forms.ListView
    Friend WithEvents ColumnName As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnEditor As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnLocalVersion As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnServerVersion As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnMachine As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnCreateTime As System.Windows.Forms.ColumnHeader
    Friend WithEvents chkMatchCase As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtProject As System.Windows.Forms.TextBox
    Friend WithEvents cmdProject As System.Windows.Forms.Button
    Friend WithEvents cboEditorOperator As System.Windows.Forms.ComboBox
    Friend WithEvents grdCondition As System.Windows.Forms.DataGrid
    Friend WithEvents txtStartTime As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtToTime As System.Windows.Forms.TextBox

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmDocumentAttributesSearch))
        Me.cmdExit = New System.Windows.Forms.Button
        Me.cmdSearch = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.tabSetting = New System.Windows.Forms.TabPage
        Me.cmdProject = New System.Windows.Forms.Button
        Me.txtProject = New System.Windows.Forms.TextBox
        Me.lblProjectName = New System.Windows.Forms.Label
        Me.chkIncludeSubProjects = New System.Windows.Forms.CheckBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmdClear = New System.Windows.Forms.Button
        Me.cmdDel = New System.Windows.Forms.Button
        Me.cmdOr = New System.Windows.Forms.Button
        Me.txtAttributeValue = New System.Windows.Forms.TextBox
        Me.cmdAnd = New System.Windows.Forms.Button
        Me.cboAttributes = New System.Windows.Forms.ComboBox
        Me.cboOperators = New System.Windows.Forms.ComboBox
        Me.chkMatchCase = New System.Windows.Forms.CheckBox
        Me.grdCondition = New System.Windows.Forms.DataGrid
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.txtToTime = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.cboEditorOperator = New System.Windows.Forms.ComboBox
        Me.txtStartTime = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtEditor = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.tabResult = New System.Windows.Forms.TabPage
        Me.lvwContents = New System.Windows.Forms.ListView
        Me.ColumnName = New System.Windows.Forms.ColumnHeader
        Me.ColumnEditor = New System.Windows.Forms.ColumnHeader
        Me.ColumnLocalVersion = New System.Windows.Forms.ColumnHeader
        Me.ColumnServerVersion = New System.Windows.Forms.ColumnHeader
        Me.ColumnMachine = New System.Windows.Forms.ColumnHeader
        Me.ColumnCreateTime = New System.Windows.Forms.ColumnHeader
        Me.TabControl1.SuspendLayout()
        Me.tabSetting.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.grdCondition, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.tabResult.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(392, 400)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(70, 20)
        Me.cmdExit.TabIndex = 64
        Me.cmdExit.Text = "Done"
        '
        'cmdSearch
        '
        Me.cmdSearch.Location = New System.Drawing.Point(320, 400)
        Me.cmdSearch.Name = "cmdSearch"
        Me.cmdSearch.Size = New System.Drawing.Size(70, 20)
        Me.cmdSearch.TabIndex = 63
        Me.cmdSearch.Text = "Search"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabSetting)
        Me.TabControl1.Controls.Add(Me.tabResult)
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(472, 392)
        Me.TabControl1.TabIndex = 62
        '
        'tabSetting
        '
        Me.tabSetting.Controls.Add(Me.cmdProject)
        Me.tabSetting.Controls.Add(Me.txtProject)
        Me.tabSetting.Controls.Add(Me.lblProjectName)
        Me.tabSetting.Controls.Add(Me.chkIncludeSubProjects)
        Me.tabSetting.Controls.Add(Me.GroupBox2)
        Me.tabSetting.Controls.Add(Me.GroupBox3)
        Me.tabSetting.Location = New System.Drawing.Point(4, 22)
        Me.tabSetting.Name = "tabSetting"
        Me.tabSetting.Size = New System.Drawing.Size(464, 366)
        Me.tabSetting.TabIndex = 0
        Me.tabSetting.Text = "Setting"
        '
        'cmdProject
        '
        Me.cmdProject.Location = New System.Drawing.Point(288, 16)
        Me.cmdProject.Name = "cmdProject"
        Me.cmdProject.Size = New System.Drawing.Size(24, 24)
        Me.cmdProject.TabIndex = 68
        Me.cmdProject.Text = "..."
        '
        'txtProject
        '
        Me.txtProject.Location = New System.Drawing.Point(64, 16)
        Me.txtProject.Name = "txtProject"
        Me.txtProject.ReadOnly = True
        Me.txtProject.Size = New System.Drawing.Size(224, 20)
        Me.txtProject.TabIndex = 67
        Me.txtProject.Text = ""
        '
        'lblProjectName
        '
        Me.lblProjectName.AutoSize = True
        Me.lblProjectName.BackColor = System.Drawing.Color.Transparent
        Me.lblProjectName.Location = New System.Drawing.Point(16, 16)
        Me.lblProjectName.Name = "lblProjectName"
        Me.lblProjectName.Size = New System.Drawing.Size(43, 16)
        Me.lblProjectName.TabIndex = 37
        Me.lblProjectName.Text = "Project:"
        '
        'chkIncludeSubProjects
        '
        Me.chkIncludeSubProjects.BackColor = System.Drawing.Color.Transparent
        Me.chkIncludeSubProjects.Checked = True
        Me.chkIncludeSubProjects.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncludeSubProjects.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIncludeSubProjects.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIncludeSubProjects.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIncludeSubProjects.Location = New System.Drawing.Point(320, 16)
        Me.chkIncludeSubProjects.Name = "chkIncludeSubProjects"
        Me.chkIncludeSubProjects.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIncludeSubProjects.Size = New System.Drawing.Size(128, 17)
        Me.chkIncludeSubProjects.TabIndex = 34
        Me.chkIncludeSubProjects.Text = "Include sub-project"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmdClear)
        Me.GroupBox2.Controls.Add(Me.cmdDel)
        Me.GroupBox2.Controls.Add(Me.cmdOr)
        Me.GroupBox2.Controls.Add(Me.txtAttributeValue)
        Me.GroupBox2.Controls.Add(Me.cmdAnd)
        Me.GroupBox2.Controls.Add(Me.cboAttributes)
        Me.GroupBox2.Controls.Add(Me.cboOperators)
        Me.GroupBox2.Controls.Add(Me.chkMatchCase)
        Me.GroupBox2.Controls.Add(Me.grdCondition)
        Me.GroupBox2.Location = New System.Drawing.Point(0, 48)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(464, 216)
        Me.GroupBox2.TabIndex = 58
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Attributes"
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(256, 256)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(40, 24)
        Me.cmdClear.TabIndex = 53
        Me.cmdClear.Text = "Clear"
        '
        'cmdDel
        '
        Me.cmdDel.Location = New System.Drawing.Point(208, 256)
        Me.cmdDel.Name = "cmdDel"
        Me.cmdDel.Size = New System.Drawing.Size(40, 24)
        Me.cmdDel.TabIndex = 52
        Me.cmdDel.Text = "Del"
        '
        'cmdOr
        '
        Me.cmdOr.Location = New System.Drawing.Point(88, 256)
        Me.cmdOr.Name = "cmdOr"
        Me.cmdOr.Size = New System.Drawing.Size(56, 24)
        Me.cmdOr.TabIndex = 51
        Me.cmdOr.Text = "OR"
        '
        'txtAttributeValue
        '
        Me.txtAttributeValue.Location = New System.Drawing.Point(232, 296)
        Me.txtAttributeValue.Name = "txtAttributeValue"
        Me.txtAttributeValue.Size = New System.Drawing.Size(80, 20)
        Me.txtAttributeValue.TabIndex = 43
        Me.txtAttributeValue.Text = "100"
        '
        'cmdAnd
        '
        Me.cmdAnd.Location = New System.Drawing.Point(24, 256)
        Me.cmdAnd.Name = "cmdAnd"
        Me.cmdAnd.Size = New System.Drawing.Size(48, 24)
        Me.cmdAnd.TabIndex = 46
        Me.cmdAnd.Text = "AND"
        '
        'cboAttributes
        '
        Me.cboAttributes.Location = New System.Drawing.Point(8, 296)
        Me.cboAttributes.Name = "cboAttributes"
        Me.cboAttributes.Size = New System.Drawing.Size(128, 21)
        Me.cboAttributes.TabIndex = 49
        Me.cboAttributes.Text = "AttributeTypeName"
        '
        'cboOperators
        '
        Me.cboOperators.Location = New System.Drawing.Point(152, 296)
        Me.cboOperators.Name = "cboOperators"
        Me.cboOperators.Size = New System.Drawing.Size(72, 21)
        Me.cboOperators.TabIndex = 50
        Me.cboOperators.Text = ">"
        '
        'chkMatchCase
        '
        Me.chkMatchCase.Location = New System.Drawing.Point(8, 184)
        Me.chkMatchCase.Name = "chkMatchCase"
        Me.chkMatchCase.Size = New System.Drawing.Size(112, 24)
        Me.chkMatchCase.TabIndex = 56
        Me.chkMatchCase.Text = "Case Sensetive"
        '
        'grdCondition
        '
        Me.grdCondition.AllowSorting = False
        Me.grdCondition.BackgroundColor = System.Drawing.SystemColors.Control
        Me.grdCondition.CaptionVisible = False
        Me.grdCondition.DataMember = ""
        Me.grdCondition.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdCondition.Location = New System.Drawing.Point(8, 16)
        Me.grdCondition.Name = "grdCondition"
        Me.grdCondition.Size = New System.Drawing.Size(448, 168)
        Me.grdCondition.TabIndex = 65
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtToTime)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.cboEditorOperator)
        Me.GroupBox3.Controls.Add(Me.txtStartTime)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.txtEditor)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Location = New System.Drawing.Point(0, 272)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(464, 88)
        Me.GroupBox3.TabIndex = 66
        Me.GroupBox3.TabStop = False
        '
        'txtToTime
        '
        Me.txtToTime.Location = New System.Drawing.Point(80, 64)
        Me.txtToTime.Name = "txtToTime"
        Me.txtToTime.Size = New System.Drawing.Size(88, 20)
        Me.txtToTime.TabIndex = 67
        Me.txtToTime.Text = "t"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(40, 64)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(32, 16)
        Me.Label4.TabIndex = 66
        Me.Label4.Text = "To:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(40, 40)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(32, 16)
        Me.Label3.TabIndex = 65
        Me.Label3.Text = "From:"
        '
        'cboEditorOperator
        '
        Me.cboEditorOperator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEditorOperator.Items.AddRange(New Object() {"Is", "Contains"})
        Me.cboEditorOperator.Location = New System.Drawing.Point(272, 40)
        Me.cboEditorOperator.Name = "cboEditorOperator"
        Me.cboEditorOperator.Size = New System.Drawing.Size(80, 21)
        Me.cboEditorOperator.TabIndex = 64
        '
        'txtStartTime
        '
        Me.txtStartTime.Location = New System.Drawing.Point(80, 40)
        Me.txtStartTime.Name = "txtStartTime"
        Me.txtStartTime.Size = New System.Drawing.Size(88, 20)
        Me.txtStartTime.TabIndex = 57
        Me.txtStartTime.Text = "100"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 16)
        Me.Label1.TabIndex = 60
        Me.Label1.Text = "Create Time"
        '
        'txtEditor
        '
        Me.txtEditor.Location = New System.Drawing.Point(360, 40)
        Me.txtEditor.Name = "txtEditor"
        Me.txtEditor.Size = New System.Drawing.Size(88, 20)
        Me.txtEditor.TabIndex = 61
        Me.txtEditor.Text = "100"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(216, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 16)
        Me.Label2.TabIndex = 63
        Me.Label2.Text = "Editor "
        '
        'tabResult
        '
        Me.tabResult.Controls.Add(Me.lvwContents)
        Me.tabResult.Location = New System.Drawing.Point(4, 22)
        Me.tabResult.Name = "tabResult"
        Me.tabResult.Size = New System.Drawing.Size(464, 366)
        Me.tabResult.TabIndex = 1
        Me.tabResult.Text = "Result"
        Me.tabResult.Visible = False
        '
        'lvwContents
        '
        Me.lvwContents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnName, Me.ColumnEditor, Me.ColumnLocalVersion, Me.ColumnServerVersion, Me.ColumnMachine, Me.ColumnCreateTime})
        Me.lvwContents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwContents.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!)
        Me.lvwContents.FullRowSelect = True
        Me.lvwContents.Location = New System.Drawing.Point(0, 0)
        Me.lvwContents.Name = "lvwContents"
        Me.lvwContents.Size = New System.Drawing.Size(464, 366)
        Me.lvwContents.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwContents.TabIndex = 5
        Me.lvwContents.View = System.Windows.Forms.View.Details
        '
        'ColumnName
        '
        Me.ColumnName.Text = "Name"
        Me.ColumnName.Width = 93
        '
        'ColumnEditor
        '
        Me.ColumnEditor.Text = "Editor"
        '
        'ColumnLocalVersion
        '
        Me.ColumnLocalVersion.Text = "Local Version"
        Me.ColumnLocalVersion.Width = 75
        '
        'ColumnServerVersion
        '
        Me.ColumnServerVersion.Text = "Server Version"
        Me.ColumnServerVersion.Width = 78
        '
        'ColumnMachine
        '
        Me.ColumnMachine.Text = "Local Machine"
        Me.ColumnMachine.Width = 90
        '
        'ColumnCreateTime
        '
        Me.ColumnCreateTime.Text = "CreateTime"
        Me.ColumnCreateTime.Width = 68
        '
        'frmDocumentAttributesSearch
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(472, 422)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.cmdSearch)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmDocumentAttributesSearch"
        Me.Text = "Document Search"
        Me.TabControl1.ResumeLayout(False)
        Me.tabSetting.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.grdCondition, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.tabResult.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
