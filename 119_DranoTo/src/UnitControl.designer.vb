Partial Class UnitControl
	Inherits System.Windows.Forms.UserControl

	'UserControl overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	Friend WithEvents cboUnit As DranoTo.NoKeyUpCombo
	Friend WithEvents mnuUnitType As System.Windows.Forms.ContextMenu
	Friend WithEvents btnUnitType As System.Windows.Forms.Button
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.cboUnit = New DranoTo.NoKeyUpCombo
		Me.btnUnitType = New System.Windows.Forms.Button
		Me.mnuUnitType = New System.Windows.Forms.ContextMenu
		Me.MenuItem1 = New System.Windows.Forms.MenuItem
		Me.MenuItem2 = New System.Windows.Forms.MenuItem
		Me.SuspendLayout()
		'
		'cboUnit
		'
		Me.cboUnit.Dock = System.Windows.Forms.DockStyle.Left
		Me.cboUnit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
		Me.cboUnit.Items.AddRange(New Object() {"Length", "Voltage"})
		Me.cboUnit.Location = New System.Drawing.Point(0, 0)
		Me.cboUnit.Name = "cboUnit"
		Me.cboUnit.Size = New System.Drawing.Size(152, 21)
		Me.cboUnit.TabIndex = 0
		'
		'btnUnitType
		'
		Me.btnUnitType.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.btnUnitType.BackColor = System.Drawing.SystemColors.InactiveBorder
		Me.btnUnitType.Dock = System.Windows.Forms.DockStyle.Right
		Me.btnUnitType.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btnUnitType.Location = New System.Drawing.Point(152, 0)
		Me.btnUnitType.Name = "btnUnitType"
		Me.btnUnitType.Size = New System.Drawing.Size(24, 22)
		Me.btnUnitType.TabIndex = 1
		Me.btnUnitType.Text = "..."
		Me.btnUnitType.UseVisualStyleBackColor = False
		'
		'mnuUnitType
		'
		Me.mnuUnitType.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem2})
		'
		'MenuItem1
		'
		Me.MenuItem1.Index = 0
		Me.MenuItem1.Text = "AAAAAA"
		'
		'MenuItem2
		'
		Me.MenuItem2.Index = 1
		Me.MenuItem2.Text = "BBBBBB"
		'
		'UnitControl
		'
		Me.Controls.Add(Me.btnUnitType)
		Me.Controls.Add(Me.cboUnit)
		Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
		Me.Name = "UnitControl"
		Me.Size = New System.Drawing.Size(173, 22)
		Me.ResumeLayout(False)

	End Sub

End Class
