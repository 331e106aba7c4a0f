<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCPMSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Parameters As System.Windows.Forms.TabPage
    Friend WithEvents Links As System.Windows.Forms.TabPage
    Friend WithEvents lblLink As System.Windows.Forms.Label
    Friend WithEvents cmdPrev As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents lstKeepValue As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmd2KeepValue As System.Windows.Forms.Button
    Friend WithEvents cmd2KeepValueAll As System.Windows.Forms.Button
    Friend WithEvents lblKeepDetail As System.Windows.Forms.Label
    Friend WithEvents lblPromptDetail As System.Windows.Forms.Label
    Friend WithEvents cmd2KeepLink As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lstBreakLink As System.Windows.Forms.ListBox
    Friend WithEvents lstKeepLink As System.Windows.Forms.ListBox
    Friend WithEvents lstPromptValue As System.Windows.Forms.ListBox
    Friend WithEvents TabSetUp As System.Windows.Forms.TabControl
    Friend WithEvents cmd2PromptValueAll As System.Windows.Forms.Button
    Friend WithEvents cmd2PromptValue As System.Windows.Forms.Button
    Friend WithEvents cmd2BreakLinkAll As System.Windows.Forms.Button
    Friend WithEvents cmd2KeepLinkAll As System.Windows.Forms.Button
    Friend WithEvents cmd2BreakLink As System.Windows.Forms.Button
    Friend WithEvents lblBreakLinkDetail As System.Windows.Forms.Label
    Friend WithEvents lblKeepLinkDetail As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.TabSetUp = New System.Windows.Forms.TabControl()
        Me.Parameters = New System.Windows.Forms.TabPage()
        Me.cmd2PromptValueAll = New System.Windows.Forms.Button()
        Me.cmd2KeepValueAll = New System.Windows.Forms.Button()
        Me.cmd2KeepValue = New System.Windows.Forms.Button()
        Me.cmd2PromptValue = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lstPromptValue = New System.Windows.Forms.ListBox()
        Me.lstKeepValue = New System.Windows.Forms.ListBox()
        Me.lblKeepDetail = New System.Windows.Forms.Label()
        Me.lblPromptDetail = New System.Windows.Forms.Label()
        Me.Links = New System.Windows.Forms.TabPage()
        Me.cmd2BreakLinkAll = New System.Windows.Forms.Button()
        Me.cmd2KeepLinkAll = New System.Windows.Forms.Button()
        Me.cmd2KeepLink = New System.Windows.Forms.Button()
        Me.cmd2BreakLink = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lstBreakLink = New System.Windows.Forms.ListBox()
        Me.lstKeepLink = New System.Windows.Forms.ListBox()
        Me.lblLink = New System.Windows.Forms.Label()
        Me.lblKeepLinkDetail = New System.Windows.Forms.Label()
        Me.lblBreakLinkDetail = New System.Windows.Forms.Label()
        Me.cmdPrev = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.TabSetUp.SuspendLayout()
        Me.Parameters.SuspendLayout()
        Me.Links.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(544, 376)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(70, 20)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(624, 376)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(70, 20)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        '
        'TabSetUp
        '
        Me.TabSetUp.Controls.Add(Me.Parameters)
        Me.TabSetUp.Controls.Add(Me.Links)
        Me.TabSetUp.Location = New System.Drawing.Point(8, 8)
        Me.TabSetUp.Name = "TabSetUp"
        Me.TabSetUp.SelectedIndex = 0
        Me.TabSetUp.Size = New System.Drawing.Size(688, 360)
        Me.TabSetUp.TabIndex = 4
        '
        'Parameters
        '
        Me.Parameters.Controls.Add(Me.cmd2PromptValueAll)
        Me.Parameters.Controls.Add(Me.cmd2KeepValueAll)
        Me.Parameters.Controls.Add(Me.cmd2KeepValue)
        Me.Parameters.Controls.Add(Me.cmd2PromptValue)
        Me.Parameters.Controls.Add(Me.Label2)
        Me.Parameters.Controls.Add(Me.Label1)
        Me.Parameters.Controls.Add(Me.lstPromptValue)
        Me.Parameters.Controls.Add(Me.lstKeepValue)
        Me.Parameters.Controls.Add(Me.lblKeepDetail)
        Me.Parameters.Controls.Add(Me.lblPromptDetail)
        Me.Parameters.Location = New System.Drawing.Point(4, 22)
        Me.Parameters.Name = "Parameters"
        Me.Parameters.Size = New System.Drawing.Size(680, 334)
        Me.Parameters.TabIndex = 0
        Me.Parameters.Text = "Parameters"
        '
        'cmd2PromptValueAll
        '
        Me.cmd2PromptValueAll.Location = New System.Drawing.Point(304, 80)
        Me.cmd2PromptValueAll.Name = "cmd2PromptValueAll"
        Me.cmd2PromptValueAll.Size = New System.Drawing.Size(70, 20)
        Me.cmd2PromptValueAll.TabIndex = 7
        Me.cmd2PromptValueAll.Text = ">>"
        '
        'cmd2KeepValueAll
        '
        Me.cmd2KeepValueAll.Location = New System.Drawing.Point(304, 144)
        Me.cmd2KeepValueAll.Name = "cmd2KeepValueAll"
        Me.cmd2KeepValueAll.Size = New System.Drawing.Size(70, 20)
        Me.cmd2KeepValueAll.TabIndex = 6
        Me.cmd2KeepValueAll.Text = "<<"
        '
        'cmd2KeepValue
        '
        Me.cmd2KeepValue.Location = New System.Drawing.Point(304, 112)
        Me.cmd2KeepValue.Name = "cmd2KeepValue"
        Me.cmd2KeepValue.Size = New System.Drawing.Size(70, 20)
        Me.cmd2KeepValue.TabIndex = 5
        Me.cmd2KeepValue.Text = "<"
        '
        'cmd2PromptValue
        '
        Me.cmd2PromptValue.Location = New System.Drawing.Point(304, 48)
        Me.cmd2PromptValue.Name = "cmd2PromptValue"
        Me.cmd2PromptValue.Size = New System.Drawing.Size(70, 20)
        Me.cmd2PromptValue.TabIndex = 4
        Me.cmd2PromptValue.Text = ">"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(384, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(106, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Prompt When Used:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Keep Value:"
        '
        'lstPromptValue
        '
        Me.lstPromptValue.Location = New System.Drawing.Point(384, 32)
        Me.lstPromptValue.Name = "lstPromptValue"
        Me.lstPromptValue.Size = New System.Drawing.Size(288, 290)
        Me.lstPromptValue.TabIndex = 1
        '
        'lstKeepValue
        '
        Me.lstKeepValue.Location = New System.Drawing.Point(8, 32)
        Me.lstKeepValue.Name = "lstKeepValue"
        Me.lstKeepValue.Size = New System.Drawing.Size(288, 290)
        Me.lstKeepValue.TabIndex = 0
        '
        'lblKeepDetail
        '
        Me.lblKeepDetail.Location = New System.Drawing.Point(8, 280)
        Me.lblKeepDetail.Name = "lblKeepDetail"
        Me.lblKeepDetail.Size = New System.Drawing.Size(288, 48)
        Me.lblKeepDetail.TabIndex = 8
        Me.lblKeepDetail.Text = "lblKeepDetail"
        Me.lblKeepDetail.Visible = False
        '
        'lblPromptDetail
        '
        Me.lblPromptDetail.Location = New System.Drawing.Point(384, 280)
        Me.lblPromptDetail.Name = "lblPromptDetail"
        Me.lblPromptDetail.Size = New System.Drawing.Size(288, 48)
        Me.lblPromptDetail.TabIndex = 9
        Me.lblPromptDetail.Visible = False
        '
        'Links
        '
        Me.Links.Controls.Add(Me.cmd2BreakLinkAll)
        Me.Links.Controls.Add(Me.cmd2KeepLinkAll)
        Me.Links.Controls.Add(Me.cmd2KeepLink)
        Me.Links.Controls.Add(Me.cmd2BreakLink)
        Me.Links.Controls.Add(Me.Label7)
        Me.Links.Controls.Add(Me.Label8)
        Me.Links.Controls.Add(Me.lstBreakLink)
        Me.Links.Controls.Add(Me.lstKeepLink)
        Me.Links.Controls.Add(Me.lblLink)
        Me.Links.Controls.Add(Me.lblKeepLinkDetail)
        Me.Links.Controls.Add(Me.lblBreakLinkDetail)
        Me.Links.Location = New System.Drawing.Point(4, 22)
        Me.Links.Name = "Links"
        Me.Links.Size = New System.Drawing.Size(680, 334)
        Me.Links.TabIndex = 1
        Me.Links.Text = "Document Links"
        '
        'cmd2BreakLinkAll
        '
        Me.cmd2BreakLinkAll.Location = New System.Drawing.Point(304, 79)
        Me.cmd2BreakLinkAll.Name = "cmd2BreakLinkAll"
        Me.cmd2BreakLinkAll.Size = New System.Drawing.Size(70, 20)
        Me.cmd2BreakLinkAll.TabIndex = 17
        Me.cmd2BreakLinkAll.Text = ">>"
        '
        'cmd2KeepLinkAll
        '
        Me.cmd2KeepLinkAll.Location = New System.Drawing.Point(304, 143)
        Me.cmd2KeepLinkAll.Name = "cmd2KeepLinkAll"
        Me.cmd2KeepLinkAll.Size = New System.Drawing.Size(70, 20)
        Me.cmd2KeepLinkAll.TabIndex = 16
        Me.cmd2KeepLinkAll.Text = "<<"
        '
        'cmd2KeepLink
        '
        Me.cmd2KeepLink.Location = New System.Drawing.Point(304, 111)
        Me.cmd2KeepLink.Name = "cmd2KeepLink"
        Me.cmd2KeepLink.Size = New System.Drawing.Size(70, 20)
        Me.cmd2KeepLink.TabIndex = 15
        Me.cmd2KeepLink.Text = "<"
        '
        'cmd2BreakLink
        '
        Me.cmd2BreakLink.Location = New System.Drawing.Point(304, 47)
        Me.cmd2BreakLink.Name = "cmd2BreakLink"
        Me.cmd2BreakLink.Size = New System.Drawing.Size(70, 20)
        Me.cmd2BreakLink.TabIndex = 14
        Me.cmd2BreakLink.Text = ">"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(384, 7)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(58, 16)
        Me.Label7.TabIndex = 13
        Me.Label7.Text = "Break Link"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 7)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(58, 16)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Keep Link:"
        '
        'lstBreakLink
        '
        Me.lstBreakLink.Location = New System.Drawing.Point(384, 31)
        Me.lstBreakLink.Name = "lstBreakLink"
        Me.lstBreakLink.Size = New System.Drawing.Size(288, 290)
        Me.lstBreakLink.TabIndex = 11
        '
        'lstKeepLink
        '
        Me.lstKeepLink.Location = New System.Drawing.Point(8, 31)
        Me.lstKeepLink.Name = "lstKeepLink"
        Me.lstKeepLink.Size = New System.Drawing.Size(288, 290)
        Me.lstKeepLink.TabIndex = 10
        '
        'lblLink
        '
        Me.lblLink.Location = New System.Drawing.Point(8, 296)
        Me.lblLink.Name = "lblLink"
        Me.lblLink.Size = New System.Drawing.Size(448, 40)
        Me.lblLink.TabIndex = 4
        Me.lblLink.Visible = False
        '
        'lblKeepLinkDetail
        '
        Me.lblKeepLinkDetail.Location = New System.Drawing.Point(8, 279)
        Me.lblKeepLinkDetail.Name = "lblKeepLinkDetail"
        Me.lblKeepLinkDetail.Size = New System.Drawing.Size(288, 48)
        Me.lblKeepLinkDetail.TabIndex = 18
        '
        'lblBreakLinkDetail
        '
        Me.lblBreakLinkDetail.Location = New System.Drawing.Point(384, 279)
        Me.lblBreakLinkDetail.Name = "lblBreakLinkDetail"
        Me.lblBreakLinkDetail.Size = New System.Drawing.Size(288, 48)
        Me.lblBreakLinkDetail.TabIndex = 19
        Me.lblBreakLinkDetail.Text = "lblPromptDetail"
        Me.lblBreakLinkDetail.Visible = False
        '
        'cmdPrev
        '
        Me.cmdPrev.Location = New System.Drawing.Point(384, 376)
        Me.cmdPrev.Name = "cmdPrev"
        Me.cmdPrev.Size = New System.Drawing.Size(70, 20)
        Me.cmdPrev.TabIndex = 5
        Me.cmdPrev.Text = "<Previous"
        Me.cmdPrev.Visible = False
        '
        'cmdNext
        '
        Me.cmdNext.Location = New System.Drawing.Point(464, 376)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(70, 20)
        Me.cmdNext.TabIndex = 6
        Me.cmdNext.Text = "Next >"
        Me.cmdNext.Visible = False
        '
        'frmCPMSetup
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(706, 400)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdPrev)
        Me.Controls.Add(Me.TabSetUp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmCPMSetup"
        Me.Text = "frmDesignmapSetup"
        Me.TabSetUp.ResumeLayout(False)
        Me.Parameters.ResumeLayout(False)
        Me.Links.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
