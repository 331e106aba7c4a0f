<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdateBlock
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

    Friend WithEvents cmdReject As System.Windows.Forms.Button
    Friend WithEvents cmdAccept As System.Windows.Forms.Button
    Friend WithEvents cmdImpact As System.Windows.Forms.Button
    Friend WithEvents cmdPutOnHold1 As System.Windows.Forms.Button
    Friend WithEvents cmdRational As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents DralaToControl1 As DralaTo.DralaToControl
    Friend WithEvents lblWarning As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdateBlock))
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdReject = New System.Windows.Forms.Button()
        Me.cmdAccept = New System.Windows.Forms.Button()
        Me.cmdImpact = New System.Windows.Forms.Button()
        Me.cmdPutOnHold1 = New System.Windows.Forms.Button()
        Me.cmdRational = New System.Windows.Forms.Button()
        Me.DralaToControl1 = New DralaTo.DralaToControl()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdHelp
        '
        Me.cmdHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdHelp.ForeColor = System.Drawing.Color.Black
        Me.cmdHelp.Location = New System.Drawing.Point(224, 384)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(78, 20)
        Me.cmdHelp.TabIndex = 2
        Me.cmdHelp.Text = "Email Inquiry"
        '
        'cmdReject
        '
        Me.cmdReject.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdReject.ForeColor = System.Drawing.Color.Black
        Me.cmdReject.Location = New System.Drawing.Point(400, 408)
        Me.cmdReject.Name = "cmdReject"
        Me.cmdReject.Size = New System.Drawing.Size(78, 20)
        Me.cmdReject.TabIndex = 1
        Me.cmdReject.Text = "Reject"
        '
        'cmdAccept
        '
        Me.cmdAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAccept.ForeColor = System.Drawing.Color.Black
        Me.cmdAccept.Location = New System.Drawing.Point(312, 408)
        Me.cmdAccept.Name = "cmdAccept"
        Me.cmdAccept.Size = New System.Drawing.Size(78, 20)
        Me.cmdAccept.TabIndex = 0
        Me.cmdAccept.Text = "Accept"
        '
        'cmdImpact
        '
        Me.cmdImpact.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdImpact.ForeColor = System.Drawing.Color.Black
        Me.cmdImpact.Location = New System.Drawing.Point(224, 408)
        Me.cmdImpact.Name = "cmdImpact"
        Me.cmdImpact.Size = New System.Drawing.Size(78, 20)
        Me.cmdImpact.TabIndex = 5
        Me.cmdImpact.Text = "Test Impact"
        '
        'cmdPutOnHold1
        '
        Me.cmdPutOnHold1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdPutOnHold1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdPutOnHold1.ForeColor = System.Drawing.Color.Black
        Me.cmdPutOnHold1.Location = New System.Drawing.Point(400, 384)
        Me.cmdPutOnHold1.Name = "cmdPutOnHold1"
        Me.cmdPutOnHold1.Size = New System.Drawing.Size(78, 20)
        Me.cmdPutOnHold1.TabIndex = 4
        Me.cmdPutOnHold1.Text = "Put on hold"
        '
        'cmdRational
        '
        Me.cmdRational.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRational.ForeColor = System.Drawing.Color.Black
        Me.cmdRational.Location = New System.Drawing.Point(312, 384)
        Me.cmdRational.Name = "cmdRational"
        Me.cmdRational.Size = New System.Drawing.Size(78, 20)
        Me.cmdRational.TabIndex = 3
        Me.cmdRational.Text = "Rationale"
        '
        'DralaToControl1
        '
        Me.DralaToControl1.BackColor = System.Drawing.SystemColors.Control
        Me.DralaToControl1.BorderSpace = 0
        Me.DralaToControl1.ControlSpace = 0
        Me.DralaToControl1.FileTypeSelect = DralaTo.DralaToControl.fileType.Ini
        Me.DralaToControl1.FromText = vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf
        Me.DralaToControl1.FromVisible = True
        Me.DralaToControl1.HighlightColor = System.Drawing.Color.Yellow
        Me.DralaToControl1.IniSections = "Parameters"
        Me.DralaToControl1.Location = New System.Drawing.Point(8, 8)
        Me.DralaToControl1.Name = "DralaToControl1"
        Me.DralaToControl1.ScrollSync = True
        Me.DralaToControl1.Size = New System.Drawing.Size(472, 344)
        Me.DralaToControl1.TabIndex = 6
        Me.DralaToControl1.ToText = vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & _
            vbCrLf & vbCrLf & vbCrLf
        Me.DralaToControl1.ToVisible = False
        '
        'lblWarning
        '
        Me.lblWarning.ForeColor = System.Drawing.Color.Black
        Me.lblWarning.Location = New System.Drawing.Point(8, 360)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Size = New System.Drawing.Size(485, 16)
        Me.lblWarning.TabIndex = 7
        '
        'frmUpdateBlock
        '
        Me.AcceptButton = Me.cmdAccept
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdPutOnHold1
        Me.ClientSize = New System.Drawing.Size(490, 440)
        Me.Controls.Add(Me.lblWarning)
        Me.Controls.Add(Me.DralaToControl1)
        Me.Controls.Add(Me.cmdRational)
        Me.Controls.Add(Me.cmdPutOnHold1)
        Me.Controls.Add(Me.cmdImpact)
        Me.Controls.Add(Me.cmdAccept)
        Me.Controls.Add(Me.cmdReject)
        Me.Controls.Add(Me.cmdHelp)
        Me.ForeColor = System.Drawing.Color.Red
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpdateBlock"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DesignBlock Update "
        Me.ResumeLayout(False)

    End Sub

End Class
