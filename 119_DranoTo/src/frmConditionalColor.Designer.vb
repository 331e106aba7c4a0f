Partial Class frmConditionalColor
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Label2.Text = GetLocalizedString("strShowColor") 'Show color
        btnOK.Text = GetLocalizedString("OKButton")
        btnCancel.Text = GetLocalizedString("CancelButton")
        radioLessThan.Text = GetLocalizedString("rbLess") 'Less
        radioLessEqualThan.Text = GetLocalizedString("rbLessOrEqual") ' Less or Equal
        Label3.Text = GetLocalizedString("strNumber") 'Number:
        Label4.Text = GetLocalizedString("strIfExpression") 'If expression
        radioEqualTo.Text = GetLocalizedString("rbEqual") 'Equal
        Me.Text = GetLocalizedString("strSetConditionalColor") 'Set Conditional Color

    End Sub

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

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnColor As System.Windows.Forms.Button
    Friend WithEvents radioLessThan As System.Windows.Forms.RadioButton
    Friend WithEvents radioLessEqualThan As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtNumber As System.Windows.Forms.TextBox
    Friend WithEvents radioEqualTo As System.Windows.Forms.RadioButton
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmConditionalColor))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnColor = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.radioLessThan = New System.Windows.Forms.RadioButton()
        Me.radioLessEqualThan = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtNumber = New System.Windows.Forms.TextBox()
        Me.radioEqualTo = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 16)
        Me.Label1.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Show color:"
        '
        'btnColor
        '
        Me.btnColor.BackColor = System.Drawing.Color.YellowGreen
        Me.btnColor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnColor.Location = New System.Drawing.Point(96, 64)
        Me.btnColor.Name = "btnColor"
        Me.btnColor.Size = New System.Drawing.Size(16, 16)
        Me.btnColor.TabIndex = 4
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOK.Location = New System.Drawing.Point(216, 96)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(70, 20)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(296, 96)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(70, 20)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'radioLessThan
        '
        Me.radioLessThan.Location = New System.Drawing.Point(96, 8)
        Me.radioLessThan.Name = "radioLessThan"
        Me.radioLessThan.Size = New System.Drawing.Size(64, 16)
        Me.radioLessThan.TabIndex = 7
        Me.radioLessThan.Text = "Less"
        '
        'radioLessEqualThan
        '
        Me.radioLessEqualThan.Checked = True
        Me.radioLessEqualThan.Location = New System.Drawing.Point(272, 8)
        Me.radioLessEqualThan.Name = "radioLessEqualThan"
        Me.radioLessEqualThan.Size = New System.Drawing.Size(96, 16)
        Me.radioLessEqualThan.TabIndex = 8
        Me.radioLessEqualThan.TabStop = True
        Me.radioLessEqualThan.Text = "Less or equal"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(32, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 16)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Number:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 16)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "If expression"
        '
        'txtNumber
        '
        Me.txtNumber.Location = New System.Drawing.Point(96, 32)
        Me.txtNumber.Name = "txtNumber"
        Me.txtNumber.Size = New System.Drawing.Size(272, 20)
        Me.txtNumber.TabIndex = 11
        Me.txtNumber.Text = ""
        '
        'radioEqualTo
        '
        Me.radioEqualTo.Location = New System.Drawing.Point(184, 8)
        Me.radioEqualTo.Name = "radioEqualTo"
        Me.radioEqualTo.Size = New System.Drawing.Size(64, 16)
        Me.radioEqualTo.TabIndex = 12
        Me.radioEqualTo.Text = "Equal"
        '
        'frmConditionalColor
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(376, 126)
        Me.Controls.Add(Me.radioEqualTo)
        Me.Controls.Add(Me.txtNumber)
        Me.Controls.Add(Me.radioLessEqualThan)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.radioLessThan)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnColor)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConditionalColor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Set Conditional Color"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
