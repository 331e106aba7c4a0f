<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KNGroupControl
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。 
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cboGroups = New System.Windows.Forms.ComboBox()
        Me.trvGroup = New System.Windows.Forms.TreeView()
        Me.trvHiddenShow = New System.Windows.Forms.TreeView()
        Me.treeContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.SuspendLayout()
        '
        'cboGroups
        '
        Me.cboGroups.Dock = System.Windows.Forms.DockStyle.Top
        Me.cboGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGroups.FormattingEnabled = True
        Me.cboGroups.Location = New System.Drawing.Point(0, 0)
        Me.cboGroups.Name = "cboGroups"
        Me.cboGroups.Size = New System.Drawing.Size(209, 21)
        Me.cboGroups.TabIndex = 1
        '
        'trvGroup
        '
        Me.trvGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.trvGroup.CheckBoxes = True
        Me.trvGroup.Location = New System.Drawing.Point(0, 27)
        Me.trvGroup.Name = "trvGroup"
        Me.trvGroup.Size = New System.Drawing.Size(208, 404)
        Me.trvGroup.TabIndex = 2
        '
        'trvHiddenShow
        '
        Me.trvHiddenShow.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.trvHiddenShow.Location = New System.Drawing.Point(0, 27)
        Me.trvHiddenShow.Name = "trvHiddenShow"
        Me.trvHiddenShow.Size = New System.Drawing.Size(208, 404)
        Me.trvHiddenShow.TabIndex = 3
        '
        'treeContextMenuStrip
        '
        Me.treeContextMenuStrip.Name = "treeContextMenuStrip"
        Me.treeContextMenuStrip.Size = New System.Drawing.Size(61, 4)
        '
        'KNGroupControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.trvHiddenShow)
        Me.Controls.Add(Me.trvGroup)
        Me.Controls.Add(Me.cboGroups)
        Me.Name = "KNGroupControl"
        Me.Size = New System.Drawing.Size(209, 432)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cboGroups As System.Windows.Forms.ComboBox
    Friend WithEvents trvGroup As System.Windows.Forms.TreeView
    Friend WithEvents trvHiddenShow As System.Windows.Forms.TreeView
    Friend WithEvents treeContextMenuStrip As System.Windows.Forms.ContextMenuStrip

End Class
