<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MultiLineComboBoxControl

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.m_multilineButton = New System.Windows.Forms.Button()
        Me.m_valueComboBox = New DranoTo.NoKeyUpCombo()
        Me.m_valueToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'm_multilineButton
        '
        Me.m_multilineButton.AutoSize = True
        Me.m_multilineButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.m_multilineButton.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.m_multilineButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.m_multilineButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.m_multilineButton.Location = New System.Drawing.Point(171, 0)
        Me.m_multilineButton.Name = "m_multilineButton"
        Me.m_multilineButton.Size = New System.Drawing.Size(30, 22)
        Me.m_multilineButton.TabIndex = 1
        Me.m_multilineButton.Text = "..."
        Me.m_multilineButton.UseVisualStyleBackColor = False
        Me.m_multilineButton.TabStop = False
        '
        'm_valueComboBox
        '
        Me.m_valueComboBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.m_valueComboBox.DrawMode = System.Windows.Forms.DrawMode.Normal
        Me.m_valueComboBox.FormattingEnabled = True
        Me.m_valueComboBox.ItemHeight = 15
        Me.m_valueComboBox.Location = New System.Drawing.Point(0, 0)
        Me.m_valueComboBox.Name = "m_valueComboBox"
        Me.m_valueComboBox.Size = New System.Drawing.Size(171, 21)
        Me.m_valueComboBox.TabIndex = 0
        Me.m_valueComboBox.TabStop = False
        '
        'MultiLineComboBoxControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.m_valueComboBox)
        Me.Controls.Add(Me.m_multilineButton)
        Me.Name = "MultiLineComboBoxControl"
        Me.Size = New System.Drawing.Size(201, 22)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

    Friend WithEvents m_multilineButton As System.Windows.Forms.Button
    Friend WithEvents m_valueComboBox As NoKeyUpCombo
    Friend WithEvents m_valueToolTip As System.Windows.Forms.ToolTip

End Class
