Partial Friend Class frmDocumentHistory
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents lstHistory As System.Windows.Forms.ListView
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents txtComment As System.Windows.Forms.TextBox
	Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
	Friend WithEvents cmdClose As System.Windows.Forms.Button
	Friend WithEvents cmdGet As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.lstHistory = New System.Windows.Forms.ListView
		Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.txtComment = New System.Windows.Forms.TextBox
		Me.cmdGet = New System.Windows.Forms.Button
		Me.cmdClose = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'lstHistory
		'
		Me.lstHistory.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
		Me.lstHistory.FullRowSelect = True
		Me.lstHistory.Location = New System.Drawing.Point(8, 24)
		Me.lstHistory.MultiSelect = False
		Me.lstHistory.Name = "lstHistory"
		Me.lstHistory.Size = New System.Drawing.Size(472, 184)
		Me.lstHistory.TabIndex = 0
		Me.lstHistory.View = System.Windows.Forms.View.Details
		'
		'ColumnHeader1
		'
		Me.ColumnHeader1.Text = "Revision"
		Me.ColumnHeader1.Width = 111
		'
		'ColumnHeader2
		'
		Me.ColumnHeader2.Text = "Date"
		Me.ColumnHeader2.Width = 202
		'
		'ColumnHeader3
		'
		Me.ColumnHeader3.Text = "Author"
		Me.ColumnHeader3.Width = 153
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(8, 8)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(48, 16)
		Me.Label1.TabIndex = 1
		Me.Label1.Text = "History"
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(8, 216)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(80, 16)
		Me.Label2.TabIndex = 2
		Me.Label2.Text = "Comment"
		'
		'txtComment
		'
		Me.txtComment.AcceptsReturn = True
		Me.txtComment.Location = New System.Drawing.Point(8, 232)
		Me.txtComment.Multiline = True
		Me.txtComment.Name = "txtComment"
		Me.txtComment.ReadOnly = True
		Me.txtComment.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
		Me.txtComment.Size = New System.Drawing.Size(472, 48)
		Me.txtComment.TabIndex = 3
		Me.txtComment.Text = ""
		'
		'cmdGet
		'
		Me.cmdGet.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdGet.Location = New System.Drawing.Point(328, 296)
		Me.cmdGet.Name = "cmdGet"
		Me.cmdGet.Size = New System.Drawing.Size(70, 20)
		Me.cmdGet.TabIndex = 4
		Me.cmdGet.Text = "Get"
		'
		'cmdClose
		'
		Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdClose.Location = New System.Drawing.Point(408, 296)
		Me.cmdClose.Name = "cmdClose"
		Me.cmdClose.Size = New System.Drawing.Size(70, 20)
		Me.cmdClose.TabIndex = 7
		Me.cmdClose.Text = "Close"
		'
		'frmDocumentHistory
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(490, 328)
		Me.Controls.Add(Me.cmdClose)
		Me.Controls.Add(Me.cmdGet)
		Me.Controls.Add(Me.txtComment)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.lstHistory)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
		Me.Name = "frmDocumentHistory"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Document History"
		Me.ResumeLayout(False)

	End Sub

End Class
