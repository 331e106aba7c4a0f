<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomFilter
    Inherits System.Windows.Forms.Form

    '表單覆寫 Dispose 以清除元件清單。
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tabLinkType As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lstBlocks As System.Windows.Forms.CheckedListBox
    Friend WithEvents lstCondition As System.Windows.Forms.ListBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cboMain As System.Windows.Forms.ComboBox
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents cboName As System.Windows.Forms.ComboBox
    Friend WithEvents cboOp As System.Windows.Forms.ComboBox
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lstLinks As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents cboFilterName As System.Windows.Forms.ComboBox
    Friend WithEvents btnNew As System.Windows.Forms.Button
    Friend WithEvents btnFilterRemove As System.Windows.Forms.Button
    Friend WithEvents btnSelectAllLinks As System.Windows.Forms.Button
    Friend WithEvents btnResetAllLinks As System.Windows.Forms.Button
    Friend WithEvents btnResetAllBlocks As System.Windows.Forms.Button
    Friend WithEvents btnSelectAllBlocks As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmCustomFilter))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tabLinkType = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.lstLinks = New System.Windows.Forms.CheckedListBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.btnUp = New System.Windows.Forms.Button()
        Me.btnDown = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtValue = New System.Windows.Forms.TextBox()
        Me.cboOp = New System.Windows.Forms.ComboBox()
        Me.cboName = New System.Windows.Forms.ComboBox()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.cboMain = New System.Windows.Forms.ComboBox()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lstCondition = New System.Windows.Forms.ListBox()
        Me.lstBlocks = New System.Windows.Forms.CheckedListBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.cboFilterName = New System.Windows.Forms.ComboBox()
        Me.btnNew = New System.Windows.Forms.Button()
        Me.btnFilterRemove = New System.Windows.Forms.Button()
        Me.btnSelectAllLinks = New System.Windows.Forms.Button()
        Me.btnResetAllLinks = New System.Windows.Forms.Button()
        Me.btnResetAllBlocks = New System.Windows.Forms.Button()
        Me.btnSelectAllBlocks = New System.Windows.Forms.Button()
        Me.tabLinkType.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Type:"
        '
        'cboType
        '
        Me.cboType.Location = New System.Drawing.Point(48, 40)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(344, 21)
        Me.cboType.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(448, 176)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(88, 16)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Block "
        '
        'tabLinkType
        '
        Me.tabLinkType.Controls.Add(Me.TabPage1)
        Me.tabLinkType.Controls.Add(Me.TabPage2)
        Me.tabLinkType.Location = New System.Drawing.Point(8, 72)
        Me.tabLinkType.Name = "tabLinkType"
        Me.tabLinkType.SelectedIndex = 0
        Me.tabLinkType.Size = New System.Drawing.Size(632, 320)
        Me.tabLinkType.TabIndex = 8
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.btnResetAllLinks)
        Me.TabPage1.Controls.Add(Me.btnSelectAllLinks)
        Me.TabPage1.Controls.Add(Me.lstLinks)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(624, 294)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Links"
        '
        'lstLinks
        '
        Me.lstLinks.CheckOnClick = True
        Me.lstLinks.Location = New System.Drawing.Point(8, 8)
        Me.lstLinks.Name = "lstLinks"
        Me.lstLinks.Size = New System.Drawing.Size(608, 244)
        Me.lstLinks.TabIndex = 7
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.btnResetAllBlocks)
        Me.TabPage2.Controls.Add(Me.btnSelectAllBlocks)
        Me.TabPage2.Controls.Add(Me.btnUp)
        Me.TabPage2.Controls.Add(Me.btnDown)
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Controls.Add(Me.btnRemove)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.lstCondition)
        Me.TabPage2.Controls.Add(Me.lstBlocks)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(624, 294)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Blocks"
        '
        'btnUp
        '
        Me.btnUp.Location = New System.Drawing.Point(384, 152)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(70, 20)
        Me.btnUp.TabIndex = 17
        Me.btnUp.Text = "Up"
        '
        'btnDown
        '
        Me.btnDown.Location = New System.Drawing.Point(464, 152)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(70, 20)
        Me.btnDown.TabIndex = 16
        Me.btnDown.Text = "Down"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtValue)
        Me.GroupBox1.Controls.Add(Me.cboOp)
        Me.GroupBox1.Controls.Add(Me.cboName)
        Me.GroupBox1.Controls.Add(Me.btnAdd)
        Me.GroupBox1.Controls.Add(Me.cboMain)
        Me.GroupBox1.Location = New System.Drawing.Point(192, 184)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(424, 96)
        Me.GroupBox1.TabIndex = 15
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "New Criteria"
        '
        'txtValue
        '
        Me.txtValue.Location = New System.Drawing.Point(280, 24)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(136, 20)
        Me.txtValue.TabIndex = 17
        Me.txtValue.Text = ""
        '
        'cboOp
        '
        Me.cboOp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOp.Items.AddRange(New Object() {"Contains", "=", "<", "<=", ">", ">=", "<>"})
        Me.cboOp.Location = New System.Drawing.Point(208, 24)
        Me.cboOp.Name = "cboOp"
        Me.cboOp.Size = New System.Drawing.Size(64, 21)
        Me.cboOp.TabIndex = 16
        '
        'cboName
        '
        Me.cboName.Location = New System.Drawing.Point(88, 24)
        Me.cboName.Name = "cboName"
        Me.cboName.Size = New System.Drawing.Size(112, 21)
        Me.cboName.TabIndex = 15
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(344, 64)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(70, 20)
        Me.btnAdd.TabIndex = 14
        Me.btnAdd.Text = "Add"
        '
        'cboMain
        '
        Me.cboMain.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMain.Items.AddRange(New Object() {"And", "Or"})
        Me.cboMain.Location = New System.Drawing.Point(16, 24)
        Me.cboMain.Name = "cboMain"
        Me.cboMain.Size = New System.Drawing.Size(64, 21)
        Me.cboMain.TabIndex = 13
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(544, 152)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(70, 20)
        Me.btnRemove.TabIndex = 14
        Me.btnRemove.Text = "Remove"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 16)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Types"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(200, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 16)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Criteria:"
        '
        'lstCondition
        '
        Me.lstCondition.Location = New System.Drawing.Point(200, 32)
        Me.lstCondition.Name = "lstCondition"
        Me.lstCondition.Size = New System.Drawing.Size(416, 108)
        Me.lstCondition.TabIndex = 9
        '
        'lstBlocks
        '
        Me.lstBlocks.CheckOnClick = True
        Me.lstBlocks.Location = New System.Drawing.Point(8, 32)
        Me.lstBlocks.Name = "lstBlocks"
        Me.lstBlocks.Size = New System.Drawing.Size(168, 199)
        Me.lstBlocks.TabIndex = 8
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(488, 400)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(70, 20)
        Me.btnOK.TabIndex = 15
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(568, 400)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(70, 20)
        Me.btnCancel.TabIndex = 16
        Me.btnCancel.Text = "Cancel"
        '
        'btnSave
        '
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSave.Location = New System.Drawing.Point(488, 40)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(70, 20)
        Me.btnSave.TabIndex = 17
        Me.btnSave.Text = "Save"
        '
        'cboFilterName
        '
        Me.cboFilterName.Location = New System.Drawing.Point(48, 8)
        Me.cboFilterName.Name = "cboFilterName"
        Me.cboFilterName.Size = New System.Drawing.Size(344, 21)
        Me.cboFilterName.TabIndex = 18
        '
        'btnNew
        '
        Me.btnNew.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnNew.Location = New System.Drawing.Point(408, 40)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(70, 20)
        Me.btnNew.TabIndex = 19
        Me.btnNew.Text = "New"
        '
        'btnFilterRemove
        '
        Me.btnFilterRemove.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnFilterRemove.Location = New System.Drawing.Point(568, 40)
        Me.btnFilterRemove.Name = "btnFilterRemove"
        Me.btnFilterRemove.Size = New System.Drawing.Size(70, 20)
        Me.btnFilterRemove.TabIndex = 20
        Me.btnFilterRemove.Text = "Remove"
        '
        'btnSelectAllLinks
        '
        Me.btnSelectAllLinks.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectAllLinks.Location = New System.Drawing.Point(8, 264)
        Me.btnSelectAllLinks.Name = "btnSelectAllLinks"
        Me.btnSelectAllLinks.Size = New System.Drawing.Size(70, 20)
        Me.btnSelectAllLinks.TabIndex = 16
        Me.btnSelectAllLinks.Text = "Select All"
        '
        'btnResetAllLinks
        '
        Me.btnResetAllLinks.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnResetAllLinks.Location = New System.Drawing.Point(88, 264)
        Me.btnResetAllLinks.Name = "btnResetAllLinks"
        Me.btnResetAllLinks.Size = New System.Drawing.Size(70, 20)
        Me.btnResetAllLinks.TabIndex = 17
        Me.btnResetAllLinks.Text = "Reset All"
        '
        'btnResetAllBlocks
        '
        Me.btnResetAllBlocks.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnResetAllBlocks.Location = New System.Drawing.Point(88, 248)
        Me.btnResetAllBlocks.Name = "btnResetAllBlocks"
        Me.btnResetAllBlocks.Size = New System.Drawing.Size(70, 20)
        Me.btnResetAllBlocks.TabIndex = 19
        Me.btnResetAllBlocks.Text = "Reset All"
        '
        'btnSelectAllBlocks
        '
        Me.btnSelectAllBlocks.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSelectAllBlocks.Location = New System.Drawing.Point(8, 248)
        Me.btnSelectAllBlocks.Name = "btnSelectAllBlocks"
        Me.btnSelectAllBlocks.Size = New System.Drawing.Size(70, 20)
        Me.btnSelectAllBlocks.TabIndex = 18
        Me.btnSelectAllBlocks.Text = "Select All"
        '
        'frmCustomFilter
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(650, 432)
        Me.Controls.Add(Me.btnFilterRemove)
        Me.Controls.Add(Me.btnNew)
        Me.Controls.Add(Me.cboFilterName)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tabLinkType)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCustomFilter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Set Up Customized Filter"
        Me.tabLinkType.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
