Partial Class frmConfirmParameter
#Region "Windows Form Designer generated code "
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Not m_disposedValue Then
            If Disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
                If Not m_rtfConvStrikeoutFont Is Nothing Then
                    m_rtfConvStrikeoutFont.Dispose()
                End If
                If Not m_rtfConvNormalFont Is Nothing Then
                    m_rtfConvNormalFont.Dispose()
                End If
            End If
            MyBase.Dispose(Disposing)
            m_disposedValue = True
        End If
    End Sub
    Private components As System.ComponentModel.IContainer
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As New System.Resources.ResourceManager(GetType(frmConfirmParameter))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdSelectAll = New System.Windows.Forms.Button
        Me.cmdDeSelectAll = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.grdEditParameters = New System.Windows.Forms.DataGrid
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtDisplayText = New System.Windows.Forms.RichTextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmdAssociate = New System.Windows.Forms.Button
        Me.cmdDisassociate = New System.Windows.Forms.Button
        Me.cmdRevert = New System.Windows.Forms.Button
        Me.grdMatchParameters = New System.Windows.Forms.DataGrid
        CType(Me.grdEditParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdMatchParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSelectAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelectAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelectAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSelectAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelectAll.Location = New System.Drawing.Point(240, 464)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelectAll.Size = New System.Drawing.Size(70, 20)
        Me.cmdSelectAll.TabIndex = 2
        Me.cmdSelectAll.Text = "Select All"
        '
        'cmdDeSelectAll
        '
        Me.cmdDeSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDeSelectAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDeSelectAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDeSelectAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeSelectAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDeSelectAll.Location = New System.Drawing.Point(320, 464)
        Me.cmdDeSelectAll.Name = "cmdDeSelectAll"
        Me.cmdDeSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDeSelectAll.Size = New System.Drawing.Size(70, 20)
        Me.cmdDeSelectAll.TabIndex = 3
        Me.cmdDeSelectAll.Text = "Unselect All"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(616, 464)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(70, 20)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "OK"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(10, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(91, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Requirement text:"
        '
        'grdEditParameters
        '
        Me.grdEditParameters.AllowNavigation = False
        Me.grdEditParameters.BackgroundColor = System.Drawing.Color.White
        Me.grdEditParameters.CaptionVisible = False
        Me.grdEditParameters.DataMember = ""
        Me.grdEditParameters.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdEditParameters.Location = New System.Drawing.Point(240, 192)
        Me.grdEditParameters.Name = "grdEditParameters"
        Me.grdEditParameters.ParentRowsBackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.grdEditParameters.ParentRowsVisible = False
        Me.grdEditParameters.Size = New System.Drawing.Size(448, 256)
        Me.grdEditParameters.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(240, 176)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(116, 16)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Identified parameters:  "
        '
        'txtDisplayText
        '
        Me.txtDisplayText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDisplayText.AutoWordSelection = True
        Me.txtDisplayText.DetectUrls = False
        Me.txtDisplayText.HideSelection = False
        Me.txtDisplayText.Location = New System.Drawing.Point(8, 24)
        Me.txtDisplayText.Name = "txtDisplayText"
        Me.txtDisplayText.ReadOnly = True
        Me.txtDisplayText.ShowSelectionMargin = True
        Me.txtDisplayText.Size = New System.Drawing.Size(680, 144)
        Me.txtDisplayText.TabIndex = 15
        Me.txtDisplayText.Text = "RichTextBox1"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 176)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(176, 16)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "Previously assigned parameters:"
        '
        'cmdAssociate
        '
        Me.cmdAssociate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAssociate.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAssociate.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAssociate.Enabled = False
        Me.cmdAssociate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAssociate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAssociate.Location = New System.Drawing.Point(8, 464)
        Me.cmdAssociate.Name = "cmdAssociate"
        Me.cmdAssociate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAssociate.Size = New System.Drawing.Size(80, 20)
        Me.cmdAssociate.TabIndex = 19
        Me.cmdAssociate.Text = "Associate"
        '
        'cmdDisassociate
        '
        Me.cmdDisassociate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDisassociate.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDisassociate.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDisassociate.Enabled = False
        Me.cmdDisassociate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDisassociate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDisassociate.Location = New System.Drawing.Point(96, 464)
        Me.cmdDisassociate.Name = "cmdDisassociate"
        Me.cmdDisassociate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDisassociate.Size = New System.Drawing.Size(80, 20)
        Me.cmdDisassociate.TabIndex = 20
        Me.cmdDisassociate.Text = "Disassociate"
        '
        'cmdRevert
        '
        Me.cmdRevert.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRevert.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRevert.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRevert.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRevert.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRevert.Location = New System.Drawing.Point(536, 464)
        Me.cmdRevert.Name = "cmdRevert"
        Me.cmdRevert.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRevert.Size = New System.Drawing.Size(70, 20)
        Me.cmdRevert.TabIndex = 21
        Me.cmdRevert.Text = "Reset"
        '
        'grdMatchParameters
        '
        Me.grdMatchParameters.BackgroundColor = System.Drawing.Color.White
        Me.grdMatchParameters.CaptionText = "Previsouly asssigned parameters"
        Me.grdMatchParameters.CaptionVisible = False
        Me.grdMatchParameters.DataMember = ""
        Me.grdMatchParameters.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdMatchParameters.Location = New System.Drawing.Point(8, 192)
        Me.grdMatchParameters.Name = "grdMatchParameters"
        Me.grdMatchParameters.Size = New System.Drawing.Size(224, 256)
        Me.grdMatchParameters.TabIndex = 22
        '
        'frmConfirmParameter
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(698, 496)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdRevert)
        Me.Controls.Add(Me.cmdDisassociate)
        Me.Controls.Add(Me.cmdAssociate)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.grdEditParameters)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdSelectAll)
        Me.Controls.Add(Me.cmdDeSelectAll)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtDisplayText)
        Me.Controls.Add(Me.grdMatchParameters)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 33)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfirmParameter"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Extract parameter(s)"
        CType(Me.grdEditParameters, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdMatchParameters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmdSelectAll As System.Windows.Forms.Button
    Public WithEvents cmdDeSelectAll As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents grdEditParameters As System.Windows.Forms.DataGrid
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtDisplayText As System.Windows.Forms.RichTextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents cmdAssociate As System.Windows.Forms.Button
    Public WithEvents cmdDisassociate As System.Windows.Forms.Button
    Public WithEvents cmdRevert As System.Windows.Forms.Button
    Friend WithEvents grdMatchParameters As System.Windows.Forms.DataGrid
#End Region 
End Class
