''' <summary>
''' A formatting toolbar that keeps one current font in m_font and reports every change through
''' FontChange, leaving the actual text styling to whoever handles the event. The Bold, Italic and
''' Underline buttons each flip their own check state and rebuild the font from that state plus the
''' other two styles read off the current font. SelectionFont goes the other way: the host pushes a
''' font in and the three buttons are re-checked to match it. Zoom only signals a direction.
''' </summary>
Friend Class KNRichTextControl

    Private m_font As Drawing.Font
    Public Property SelectionFont() As System.Drawing.Font
        Get
            Return m_font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            ' Setting the font only syncs the buttons and never raises FontChange, so pushing the
            ' selection's font does not echo back to the host.
            m_font = Value
            If m_font IsNot Nothing Then
                Dim btn As DevComponents.DotNetBar.ButtonItem
                btn = Bar1.Items("btnBold")
                btn.Checked = m_font.Bold
                btn = Bar1.Items("btnUnderLine")
                btn.Checked = m_font.Underline
                btn = Bar1.Items("btnItalic")
                btn.Checked = m_font.Italic
            End If
        End Set
    End Property

    Public Event FontChange(ByVal f As Drawing.Font)
    Public Event Zoom(ByVal inOut As Boolean)

    Private Sub btnBold_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBold.Click
        ' The check is flipped before the style is built, so Checked now gives the new bold state.
        ' For an italic font, clicking gives Bold(1)+Italic(2)=3; the FontStyle flags are distinct
        ' bits, so adding them acts like Or.
        btnBold.Checked = Not btnBold.Checked
        If btnBold.Checked Then
            ' Only the three button styles are rebuilt, so any Strikeout on m_font is dropped.
            m_font = New Drawing.Font(m_font, FontStyle.Bold + IIf(m_font.Underline, FontStyle.Underline, 0) + IIf(m_font.Italic, FontStyle.Italic, 0))
        Else
            m_font = New Drawing.Font(m_font, IIf(m_font.Underline, FontStyle.Underline, 0) + IIf(m_font.Italic, FontStyle.Italic, 0))
        End If
        RaiseEvent FontChange(m_font)
    End Sub

    Private Sub btnFont_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnFont.Click
        FontDialog1.Font = m_font
        ' The dialog result is not checked, so FontChange is raised whether or not the user
        ' confirms.
        FontDialog1.ShowDialog()
        m_font = FontDialog1.Font
        RaiseEvent FontChange(m_font)
    End Sub

    Private Sub KNRichTextControl_Load(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles MyBase.Load
        ' This is the starting font until the host sets SelectionFont, and the buttons are not
        ' synced to it here.
        m_font = New System.Drawing.Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular, GraphicsUnit.Pixel)
    End Sub

    Private Sub btnItalic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnItalic.Click
        btnItalic.Checked = Not btnItalic.Checked
        If btnItalic.Checked Then
            m_font = New Drawing.Font(m_font, FontStyle.Italic + IIf(m_font.Bold, FontStyle.Bold, 0) + IIf(m_font.Underline, FontStyle.Underline, 0))
        Else
            m_font = New Drawing.Font(m_font, IIf(m_font.Bold, FontStyle.Bold, 0) + IIf(m_font.Underline, FontStyle.Underline, 0))
        End If
        RaiseEvent FontChange(m_font)
    End Sub

    Private Sub btnUnderLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnderLine.Click
        btnUnderLine.Checked = Not btnUnderLine.Checked
        If btnUnderLine.Checked Then
            m_font = New Drawing.Font(m_font, FontStyle.Underline + IIf(m_font.Bold, FontStyle.Bold, 0) + IIf(m_font.Italic, FontStyle.Italic, 0))
        Else
            m_font = New Drawing.Font(m_font, IIf(m_font.Bold, FontStyle.Bold, 0) + IIf(m_font.Italic, FontStyle.Italic, 0))
        End If
        RaiseEvent FontChange(m_font)
    End Sub

    Private Sub btnZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZoomOut.Click
        ' False means zoom out and True means zoom in; the scaling itself is left to the handler.
        RaiseEvent Zoom(False)
    End Sub

    Private Sub btZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btZoomIn.Click
        RaiseEvent Zoom(True)
    End Sub
End Class
