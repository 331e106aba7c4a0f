Partial Class Search
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer

    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents cboFindText As System.Windows.Forms.ComboBox
    Public WithEvents chkFindWholeWord As System.Windows.Forms.CheckBox
    Public WithEvents chkMatchCase As System.Windows.Forms.CheckBox
    Public WithEvents cmdFind As System.Windows.Forms.Button
    Public WithEvents chkAccrossProject As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents cboPlace As System.Windows.Forms.ComboBox
    Friend WithEvents lblResult As System.Windows.Forms.Label
    Public WithEvents Line2 As System.Windows.Forms.Label
    Friend WithEvents trvResult As System.Windows.Forms.TreeView
    Friend WithEvents lblScope As System.Windows.Forms.Label
    Friend WithEvents cboSearchScope As System.Windows.Forms.ComboBox
    Friend WithEvents lblProjectName As System.Windows.Forms.Label
    Friend WithEvents txtProjectName As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectProject As System.Windows.Forms.Button
    Friend WithEvents btnAdvancedSearch As System.Windows.Forms.Button
    Friend WithEvents btnSelectStatus As System.Windows.Forms.Button
    Friend WithEvents txtStatusList As System.Windows.Forms.TextBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents toolTipStatuses As System.Windows.Forms.ToolTip
    'NOTE: Do not modify the design below with the code editor.
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Search))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboFindText = New System.Windows.Forms.ComboBox()
        Me.chkFindWholeWord = New System.Windows.Forms.CheckBox()
        Me.chkMatchCase = New System.Windows.Forms.CheckBox()
        Me.cmdFind = New System.Windows.Forms.Button()
        Me.chkAccrossProject = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboPlace = New System.Windows.Forms.ComboBox()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.Line2 = New System.Windows.Forms.Label()
        Me.trvResult = New System.Windows.Forms.TreeView()
        Me.lblScope = New System.Windows.Forms.Label()
        Me.cboSearchScope = New System.Windows.Forms.ComboBox()
        Me.lblProjectName = New System.Windows.Forms.Label()
        Me.txtProjectName = New System.Windows.Forms.TextBox()
        Me.btnSelectProject = New System.Windows.Forms.Button()
        Me.btnAdvancedSearch = New System.Windows.Forms.Button()
        Me.btnSelectStatus = New System.Windows.Forms.Button()
        Me.txtStatusList = New System.Windows.Forms.TextBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.toolTipStatuses = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(320, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "SearchForLabel"
        '
        'cboFindText
        '
        Me.cboFindText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFindText.BackColor = System.Drawing.SystemColors.Window
        Me.cboFindText.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboFindText.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboFindText.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboFindText.Location = New System.Drawing.Point(8, 26)
        Me.cboFindText.Name = "cboFindText"
        Me.cboFindText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboFindText.Size = New System.Drawing.Size(320, 22)
        Me.cboFindText.TabIndex = 11
        '
        'chkFindWholeWord
        '
        Me.chkFindWholeWord.BackColor = System.Drawing.Color.Transparent
        Me.chkFindWholeWord.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFindWholeWord.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFindWholeWord.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFindWholeWord.Location = New System.Drawing.Point(8, 194)
        Me.chkFindWholeWord.Name = "chkFindWholeWord"
        Me.chkFindWholeWord.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFindWholeWord.Size = New System.Drawing.Size(320, 16)
        Me.chkFindWholeWord.TabIndex = 12
        Me.chkFindWholeWord.Text = "FindWholeWordOnlyCheckBox"
        Me.chkFindWholeWord.UseVisualStyleBackColor = False
        '
        'chkMatchCase
        '
        Me.chkMatchCase.BackColor = System.Drawing.Color.Transparent
        Me.chkMatchCase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkMatchCase.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkMatchCase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkMatchCase.Location = New System.Drawing.Point(8, 213)
        Me.chkMatchCase.Name = "chkMatchCase"
        Me.chkMatchCase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkMatchCase.Size = New System.Drawing.Size(320, 16)
        Me.chkMatchCase.TabIndex = 13
        Me.chkMatchCase.Text = "MatchCaseCheckBox"
        Me.chkMatchCase.UseVisualStyleBackColor = False
        '
        'cmdFind
        '
        Me.cmdFind.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFind.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFind.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdFind.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFind.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFind.Location = New System.Drawing.Point(8, 284)
        Me.cmdFind.Name = "cmdFind"
        Me.cmdFind.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFind.Size = New System.Drawing.Size(90, 20)
        Me.cmdFind.TabIndex = 15
        Me.cmdFind.Text = "SearchButton"
        Me.cmdFind.UseVisualStyleBackColor = False
        '
        'chkAccrossProject
        '
        Me.chkAccrossProject.BackColor = System.Drawing.Color.Transparent
        Me.chkAccrossProject.Checked = True
        Me.chkAccrossProject.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAccrossProject.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAccrossProject.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAccrossProject.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAccrossProject.Location = New System.Drawing.Point(8, 261)
        Me.chkAccrossProject.Name = "chkAccrossProject"
        Me.chkAccrossProject.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAccrossProject.Size = New System.Drawing.Size(320, 16)
        Me.chkAccrossProject.TabIndex = 17
        Me.chkAccrossProject.Text = "IncludeSubProjectCheckBox"
        Me.chkAccrossProject.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(8, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(320, 16)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "SearchInLabel"
        '
        'cboPlace
        '
        Me.cboPlace.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboPlace.BackColor = System.Drawing.SystemColors.Window
        Me.cboPlace.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboPlace.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPlace.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPlace.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboPlace.Items.AddRange(New Object() {"Name"})
        Me.cboPlace.Location = New System.Drawing.Point(8, 72)
        Me.cboPlace.Name = "cboPlace"
        Me.cboPlace.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboPlace.Size = New System.Drawing.Size(320, 22)
        Me.cboPlace.TabIndex = 20
        '
        'lblResult
        '
        Me.lblResult.BackColor = System.Drawing.Color.Transparent
        Me.lblResult.Location = New System.Drawing.Point(8, 310)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(320, 16)
        Me.lblResult.TabIndex = 21
        Me.lblResult.Text = "SearchResultsLabel"
        '
        'Line2
        '
        Me.Line2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Line2.BackColor = System.Drawing.SystemColors.Info
        Me.Line2.Location = New System.Drawing.Point(11, 323)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(320, 1)
        Me.Line2.TabIndex = 24
        '
        'trvResult
        '
        Me.trvResult.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trvResult.Location = New System.Drawing.Point(8, 331)
        Me.trvResult.Name = "trvResult"
        Me.trvResult.Size = New System.Drawing.Size(320, 210)
        Me.trvResult.TabIndex = 26
        '
        'lblScope
        '
        Me.lblScope.BackColor = System.Drawing.Color.Transparent
        Me.lblScope.Location = New System.Drawing.Point(8, 146)
        Me.lblScope.Name = "lblScope"
        Me.lblScope.Size = New System.Drawing.Size(320, 16)
        Me.lblScope.TabIndex = 27
        Me.lblScope.Text = "SearchScopeLabel"
        '
        'cboSearchScope
        '
        Me.cboSearchScope.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSearchScope.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSearchScope.Items.AddRange(New Object() {"Current View", "Project", "Common Practice"})
        Me.cboSearchScope.Location = New System.Drawing.Point(8, 164)
        Me.cboSearchScope.Name = "cboSearchScope"
        Me.cboSearchScope.Size = New System.Drawing.Size(320, 21)
        Me.cboSearchScope.TabIndex = 28
        '
        'lblProjectName
        '
        Me.lblProjectName.BackColor = System.Drawing.Color.Transparent
        Me.lblProjectName.Location = New System.Drawing.Point(8, 238)
        Me.lblProjectName.Name = "lblProjectName"
        Me.lblProjectName.Size = New System.Drawing.Size(86, 16)
        Me.lblProjectName.TabIndex = 29
        Me.lblProjectName.Text = "ProjectNameLabel"
        '
        'txtProjectName
        '
        Me.txtProjectName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtProjectName.BackColor = System.Drawing.SystemColors.Control
        Me.txtProjectName.Location = New System.Drawing.Point(92, 238)
        Me.txtProjectName.Name = "txtProjectName"
        Me.txtProjectName.ReadOnly = True
        Me.txtProjectName.Size = New System.Drawing.Size(199, 20)
        Me.txtProjectName.TabIndex = 30
        '
        'btnSelectProject
        '
        Me.btnSelectProject.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelectProject.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectProject.Location = New System.Drawing.Point(298, 238)
        Me.btnSelectProject.Name = "btnSelectProject"
        Me.btnSelectProject.Size = New System.Drawing.Size(24, 20)
        Me.btnSelectProject.TabIndex = 31
        Me.btnSelectProject.Text = "..."
        '
        'btnAdvancedSearch
        '
        Me.btnAdvancedSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAdvancedSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAdvancedSearch.FlatAppearance.BorderSize = 0
        Me.btnAdvancedSearch.Image = CType(resources.GetObject("btnAdvancedSearch.Image"), System.Drawing.Image)
        Me.btnAdvancedSearch.Location = New System.Drawing.Point(105, 284)
        Me.btnAdvancedSearch.Name = "btnAdvancedSearch"
        Me.btnAdvancedSearch.Size = New System.Drawing.Size(21, 21)
        Me.btnAdvancedSearch.TabIndex = 32
        '
        'btnSelectStatus
        '
        Me.btnSelectStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelectStatus.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectStatus.Location = New System.Drawing.Point(298, 118)
        Me.btnSelectStatus.Name = "btnSelectStatus"
        Me.btnSelectStatus.Size = New System.Drawing.Size(24, 20)
        Me.btnSelectStatus.TabIndex = 34
        Me.btnSelectStatus.Text = "..."
        '
        'txtStatusList
        '
        Me.txtStatusList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtStatusList.BackColor = System.Drawing.SystemColors.Control
        Me.txtStatusList.Location = New System.Drawing.Point(8, 118)
        Me.txtStatusList.Name = "txtStatusList"
        Me.txtStatusList.ReadOnly = True
        Me.txtStatusList.Size = New System.Drawing.Size(283, 20)
        Me.txtStatusList.TabIndex = 33
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Location = New System.Drawing.Point(8, 100)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(320, 16)
        Me.lblStatus.TabIndex = 35
        Me.lblStatus.Text = "StatusLabel"
        '
        'Search
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnSelectStatus)
        Me.Controls.Add(Me.txtStatusList)
        Me.Controls.Add(Me.btnAdvancedSearch)
        Me.Controls.Add(Me.btnSelectProject)
        Me.Controls.Add(Me.txtProjectName)
        Me.Controls.Add(Me.lblProjectName)
        Me.Controls.Add(Me.cboSearchScope)
        Me.Controls.Add(Me.lblScope)
        Me.Controls.Add(Me.trvResult)
        Me.Controls.Add(Me.Line2)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.cboPlace)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.chkAccrossProject)
        Me.Controls.Add(Me.cmdFind)
        Me.Controls.Add(Me.chkMatchCase)
        Me.Controls.Add(Me.chkFindWholeWord)
        Me.Controls.Add(Me.cboFindText)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Search"
        Me.Size = New System.Drawing.Size(336, 544)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
