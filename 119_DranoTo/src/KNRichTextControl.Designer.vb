<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class KNRichTextControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If m_font IsNot Nothing Then
                m_font.Dispose()
            End If

            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Bar1 As DevComponents.DotNetBar.Bar
    Friend WithEvents btnBold As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnItalic As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnUnderLine As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnFont As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btZoomIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnZoomOut As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents FontDialog1 As System.Windows.Forms.FontDialog

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(KNRichTextControl))
        Me.Bar1 = New DevComponents.DotNetBar.Bar()
        Me.btnBold = New DevComponents.DotNetBar.ButtonItem()
        Me.btnItalic = New DevComponents.DotNetBar.ButtonItem()
        Me.btnUnderLine = New DevComponents.DotNetBar.ButtonItem()
        Me.btnFont = New DevComponents.DotNetBar.ButtonItem()
        Me.btZoomIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.FontDialog1 = New System.Windows.Forms.FontDialog()
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Bar1
        '
        Me.Bar1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Bar1.EqualButtonSize = True
        Me.Bar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnBold, Me.btnItalic, Me.btnUnderLine, Me.btnFont, Me.btZoomIn, Me.btnZoomOut})
        Me.Bar1.Location = New System.Drawing.Point(0, 0)
        Me.Bar1.Name = "Bar1"
        Me.Bar1.Size = New System.Drawing.Size(168, 25)
        Me.Bar1.Stretch = True
        Me.Bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2003
        Me.Bar1.TabIndex = 0
        Me.Bar1.TabStop = False
        Me.Bar1.Text = "Bar1"
        '
        'btnBold
        '
        Me.btnBold.FontBold = True
        Me.btnBold.Image = CType(resources.GetObject("btnBold.Image"), System.Drawing.Image)
        Me.btnBold.ImagePaddingHorizontal = 8
        Me.btnBold.Name = "btnBold"
        Me.btnBold.Text = "B"
        '
        'btnItalic
        '
        Me.btnItalic.FontBold = True
        Me.btnItalic.FontItalic = True
        Me.btnItalic.Image = CType(resources.GetObject("btnItalic.Image"), System.Drawing.Image)
        Me.btnItalic.ImagePaddingHorizontal = 8
        Me.btnItalic.Name = "btnItalic"
        Me.btnItalic.Text = "I"
        '
        'btnUnderLine
        '
        Me.btnUnderLine.FontBold = True
        Me.btnUnderLine.FontUnderline = True
        Me.btnUnderLine.Image = CType(resources.GetObject("btnUnderLine.Image"), System.Drawing.Image)
        Me.btnUnderLine.ImagePaddingHorizontal = 8
        Me.btnUnderLine.Name = "btnUnderLine"
        Me.btnUnderLine.Text = "U"
        '
        'btnFont
        '
        Me.btnFont.FontBold = True
        Me.btnFont.Image = CType(resources.GetObject("btnFont.Image"), System.Drawing.Image)
        Me.btnFont.ImagePaddingHorizontal = 8
        Me.btnFont.Name = "btnFont"
        Me.btnFont.PopupWidth = 210
        Me.btnFont.Text = "F"
        '
        'btZoomIn
        '
        Me.btZoomIn.DisabledImage = CType(resources.GetObject("btZoomIn.DisabledImage"), System.Drawing.Image)
        Me.btZoomIn.Image = CType(resources.GetObject("btZoomIn.Image"), System.Drawing.Image)
        Me.btZoomIn.ImagePaddingHorizontal = 8
        Me.btZoomIn.Name = "btZoomIn"
        '
        'btnZoomOut
        '
        Me.btnZoomOut.DisabledImage = CType(resources.GetObject("btnZoomOut.DisabledImage"), System.Drawing.Image)
        Me.btnZoomOut.Image = CType(resources.GetObject("btnZoomOut.Image"), System.Drawing.Image)
        Me.btnZoomOut.ImagePaddingHorizontal = 8
        Me.btnZoomOut.Name = "btnZoomOut"
        Me.btnZoomOut.Text = "ButtonItem1"
        '
        'KNRichTextControl
        '
        Me.Controls.Add(Me.Bar1)
        Me.Name = "KNRichTextControl"
        Me.Size = New System.Drawing.Size(168, 24)
        CType(Me.Bar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
