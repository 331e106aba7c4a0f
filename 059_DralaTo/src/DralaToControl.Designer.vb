Partial Class DralaToControl
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not (m_rtfConvStrikeoutFont Is Nothing) Then
                m_rtfConvStrikeoutFont.Dispose()
            End If
            If Not (m_rtfConvNormalFont Is Nothing) Then
                m_rtfConvNormalFont.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents FromTextBox As System.Windows.Forms.RichTextBox


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(DralaToControl))
        Me.ToTextBox = New System.Windows.Forms.RichTextBox
        Me.FromTextBox = New System.Windows.Forms.RichTextBox
        Me.SuspendLayout()
        '
        'ToTextBox
        '
        Me.ToTextBox.AccessibleDescription = resources.GetString("ToTextBox.AccessibleDescription")
        Me.ToTextBox.AccessibleName = resources.GetString("ToTextBox.AccessibleName")
        Me.ToTextBox.Anchor = CType(resources.GetObject("ToTextBox.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.ToTextBox.AutoSize = CType(resources.GetObject("ToTextBox.AutoSize"), Boolean)
        Me.ToTextBox.BackgroundImage = CType(resources.GetObject("ToTextBox.BackgroundImage"), System.Drawing.Image)
        Me.ToTextBox.BulletIndent = CType(resources.GetObject("ToTextBox.BulletIndent"), Integer)
        Me.ToTextBox.Dock = CType(resources.GetObject("ToTextBox.Dock"), System.Windows.Forms.DockStyle)
        Me.ToTextBox.Enabled = CType(resources.GetObject("ToTextBox.Enabled"), Boolean)
        Me.ToTextBox.Font = CType(resources.GetObject("ToTextBox.Font"), System.Drawing.Font)
        Me.ToTextBox.ImeMode = CType(resources.GetObject("ToTextBox.ImeMode"), System.Windows.Forms.ImeMode)
        Me.ToTextBox.Location = CType(resources.GetObject("ToTextBox.Location"), System.Drawing.Point)
        Me.ToTextBox.MaxLength = CType(resources.GetObject("ToTextBox.MaxLength"), Integer)
        Me.ToTextBox.Multiline = CType(resources.GetObject("ToTextBox.Multiline"), Boolean)
        Me.ToTextBox.Name = "ToTextBox"
        Me.ToTextBox.ReadOnly = True
        Me.ToTextBox.RightMargin = CType(resources.GetObject("ToTextBox.RightMargin"), Integer)
        Me.ToTextBox.RightToLeft = CType(resources.GetObject("ToTextBox.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.ToTextBox.ScrollBars = CType(resources.GetObject("ToTextBox.ScrollBars"), System.Windows.Forms.RichTextBoxScrollBars)
        Me.ToTextBox.Size = CType(resources.GetObject("ToTextBox.Size"), System.Drawing.Size)
        Me.ToTextBox.TabIndex = CType(resources.GetObject("ToTextBox.TabIndex"), Integer)
        Me.ToTextBox.Text = resources.GetString("ToTextBox.Text")
        Me.ToTextBox.Visible = CType(resources.GetObject("ToTextBox.Visible"), Boolean)
        Me.ToTextBox.WordWrap = CType(resources.GetObject("ToTextBox.WordWrap"), Boolean)
        Me.ToTextBox.ZoomFactor = CType(resources.GetObject("ToTextBox.ZoomFactor"), Single)
        '
        'FromTextBox
        '
        Me.FromTextBox.AccessibleDescription = resources.GetString("FromTextBox.AccessibleDescription")
        Me.FromTextBox.AccessibleName = resources.GetString("FromTextBox.AccessibleName")
        Me.FromTextBox.Anchor = CType(resources.GetObject("FromTextBox.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.FromTextBox.AutoSize = CType(resources.GetObject("FromTextBox.AutoSize"), Boolean)
        Me.FromTextBox.BackgroundImage = CType(resources.GetObject("FromTextBox.BackgroundImage"), System.Drawing.Image)
        Me.FromTextBox.BulletIndent = CType(resources.GetObject("FromTextBox.BulletIndent"), Integer)
        Me.FromTextBox.Dock = CType(resources.GetObject("FromTextBox.Dock"), System.Windows.Forms.DockStyle)
        Me.FromTextBox.Enabled = CType(resources.GetObject("FromTextBox.Enabled"), Boolean)
        Me.FromTextBox.Font = CType(resources.GetObject("FromTextBox.Font"), System.Drawing.Font)
        Me.FromTextBox.ImeMode = CType(resources.GetObject("FromTextBox.ImeMode"), System.Windows.Forms.ImeMode)
        Me.FromTextBox.Location = CType(resources.GetObject("FromTextBox.Location"), System.Drawing.Point)
        Me.FromTextBox.MaxLength = CType(resources.GetObject("FromTextBox.MaxLength"), Integer)
        Me.FromTextBox.Multiline = CType(resources.GetObject("FromTextBox.Multiline"), Boolean)
        Me.FromTextBox.Name = "FromTextBox"
        Me.FromTextBox.ReadOnly = True
        Me.FromTextBox.RightMargin = CType(resources.GetObject("FromTextBox.RightMargin"), Integer)
        Me.FromTextBox.RightToLeft = CType(resources.GetObject("FromTextBox.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.FromTextBox.ScrollBars = CType(resources.GetObject("FromTextBox.ScrollBars"), System.Windows.Forms.RichTextBoxScrollBars)
        Me.FromTextBox.Size = CType(resources.GetObject("FromTextBox.Size"), System.Drawing.Size)
        Me.FromTextBox.TabIndex = CType(resources.GetObject("FromTextBox.TabIndex"), Integer)
        Me.FromTextBox.Text = resources.GetString("FromTextBox.Text")
        Me.FromTextBox.Visible = CType(resources.GetObject("FromTextBox.Visible"), Boolean)
        Me.FromTextBox.WordWrap = CType(resources.GetObject("FromTextBox.WordWrap"), Boolean)
        Me.FromTextBox.ZoomFactor = CType(resources.GetObject("FromTextBox.ZoomFactor"), Single)
        '
        'DralaToControl
        '
        Me.AccessibleDescription = resources.GetString("$this.AccessibleDescription")
        Me.AccessibleName = resources.GetString("$this.AccessibleName")
        Me.AutoScroll = CType(resources.GetObject("$this.AutoScroll"), Boolean)
        Me.AutoScrollMargin = CType(resources.GetObject("$this.AutoScrollMargin"), System.Drawing.Size)
        Me.AutoScrollMinSize = CType(resources.GetObject("$this.AutoScrollMinSize"), System.Drawing.Size)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.Controls.Add(Me.ToTextBox)
        Me.Controls.Add(Me.FromTextBox)
        Me.Enabled = CType(resources.GetObject("$this.Enabled"), Boolean)
        Me.Font = CType(resources.GetObject("$this.Font"), System.Drawing.Font)
        Me.ImeMode = CType(resources.GetObject("$this.ImeMode"), System.Windows.Forms.ImeMode)
        Me.Location = CType(resources.GetObject("$this.Location"), System.Drawing.Point)
        Me.Name = "DralaToControl"
        Me.RightToLeft = CType(resources.GetObject("$this.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.Size = CType(resources.GetObject("$this.Size"), System.Drawing.Size)
        Me.ResumeLayout(False)

    End Sub

End Class
