''' <summary>
''' Dialog that edits one conditional block color: a comparison (less than, less or equal, equal)
''' against a value, a picked color, and the dynamic look whose condition is rebuilt from parsed
''' sections. The DynamicLook setter parses the look's condition against its node's parameters into
''' m_sections and must run before the getter, which writes the regenerated condition back into that
''' same look. Range converts between the radio buttons plus text box and a string such as "&lt;=5".
''' </summary>
Friend Class frmConditionalColor
    Private m_look As KNBlockDynamicLook
    Private m_color As System.Drawing.Color
    Private m_sections As KNConditionSections

    Public Property DynamicLook() As KNBlockDynamicLook
        Get
            Dim condition As KNCondition = New KNCondition()
            'Force the condition to get regenerate
            condition.ConditionSections = m_sections
            m_look.Condition = condition.Condition

            Return m_look
        End Get

        Set(ByVal Value As KNBlockDynamicLook)
            m_look = Value
            btnColor.BackColor = m_look.BlockColor
            Dim condition As KNCondition = New KNCondition()
            condition.SetupCondition(m_look.Condition, m_look.Node.Parameters)
            m_sections = condition.ConditionSections
        End Set
    End Property

    Public Property Range() As String
        Get
            Dim number As String
            If IsNumeric(txtNumber.Text) = True Then
                ' Numbers are normalized to at most three decimals, e.g. "2.50000" becomes "2.5"
                ' and "3.14159" becomes "3.142"; other text passes through as typed.
                number = CDbl(txtNumber.Text).ToString("0.###")
            Else
                number = txtNumber.Text
            End If


            If radioLessEqualThan.Checked = True Then
                Return "<=" & number
            ElseIf radioEqualTo.Checked = True Then
                Return "=" & number
            Else
                Return "<" & number
            End If

        End Get
        Set(ByVal Value As String)
            ' Only a string starting with "<=" or "=" selects those options; anything else counts
            ' as less-than and loses its first character, e.g. "<7" shows "7". Double quotes are
            ' stripped from the value.
            If Value.IndexOf("<=") = 0 Then
                radioLessEqualThan.Checked = True
                txtNumber.Text = Value.Substring(2).Replace("""", "")
            Else
                If Value.IndexOf("=") = 0 Then
                    radioEqualTo.Checked = True
                Else
                    radioLessThan.Checked = True
                End If
                txtNumber.Text = Value.Substring(1).Replace("""", "")
            End If
        End Set
    End Property

    Public Property Color() As System.Drawing.Color
        Get
            Return m_color
        End Get
        Set(ByVal Value As System.Drawing.Color)
            m_color = Value
            btnColor.BackColor = Value
        End Set
    End Property

    Private Sub btnColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColor.Click
        Dim dlgColor As ColorDialog = New ColorDialog
        If dlgColor.ShowDialog() = DialogResult.OK Then
            ' Both fields change only when the user confirms with OK; cancelling leaves the
            ' previous color.
            btnColor.BackColor = dlgColor.Color
            m_color = dlgColor.Color
        End If
    End Sub

End Class
