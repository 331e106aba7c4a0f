<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGroupLinks
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmGroupLinks))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.lvwLinks = New System.Windows.Forms.ListView()
        Me.ColType = New System.Windows.Forms.ColumnHeader()
        Me.colGroupA = New System.Windows.Forms.ColumnHeader()
        Me.colDirection = New System.Windows.Forms.ColumnHeader()
        Me.colGroupB = New System.Windows.Forms.ColumnHeader()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "arrow_left")
        Me.ImageList1.Images.SetKeyName(1, "arrow_right")
        '
        'lvwLinks
        '
        Me.lvwLinks.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lvwLinks.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColType, Me.colGroupA, Me.colDirection, Me.colGroupB})
        Me.lvwLinks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvwLinks.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.5!)
        Me.lvwLinks.FullRowSelect = True
        Me.lvwLinks.GridLines = True
        Me.lvwLinks.LabelWrap = False
        Me.lvwLinks.Location = New System.Drawing.Point(0, 0)
        Me.lvwLinks.Name = "lvwLinks"
        Me.lvwLinks.Size = New System.Drawing.Size(347, 68)
        Me.lvwLinks.SmallImageList = Me.ImageList1
        Me.lvwLinks.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.lvwLinks.TabIndex = 5
        Me.lvwLinks.TabStop = False
        Me.lvwLinks.UseCompatibleStateImageBehavior = False
        Me.lvwLinks.View = System.Windows.Forms.View.Details
        '
        'ColType
        '
        Me.ColType.Text = "Type"
        Me.ColType.Width = 118
        '
        'colGroupA
        '
        Me.colGroupA.Text = ""
        Me.colGroupA.Width = 93
        '
        'colDirection
        '
        Me.colDirection.Text = "<->"
        Me.colDirection.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.colDirection.Width = 43
        '
        'colGroupB
        '
        Me.colGroupB.Text = ""
        Me.colGroupB.Width = 93
        '
        'frmGroupLinks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.LightYellow
        Me.ClientSize = New System.Drawing.Size(347, 68)
        Me.ControlBox = False
        Me.Controls.Add(Me.lvwLinks)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmGroupLinks"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents lvwLinks As System.Windows.Forms.ListView
    Friend WithEvents ColType As System.Windows.Forms.ColumnHeader
    Friend WithEvents colGroupA As System.Windows.Forms.ColumnHeader
    Friend WithEvents colGroupB As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDirection As System.Windows.Forms.ColumnHeader
End Class
