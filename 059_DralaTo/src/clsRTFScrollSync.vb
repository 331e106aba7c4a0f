''' <summary>
''' Keeps the vertical scroll position of several rich text boxes together: when one scrolls, the
''' others show the same first line. Horizontal scrolling is not followed (ScrollBarToSync
''' Horizontal alone syncs nothing).
''' </summary>
Friend Class clsRTFScrollSync

    Public ScrollBarToSync As ScrollBars = ScrollBars.Both

    Private ReadOnly m_controls As New List(Of RichTextBox)
    Private m_syncing As Boolean

    Public Sub AddControl(ByVal control As RichTextBox)
        m_controls.Add(control)
        AddHandler control.VScroll, AddressOf OnVScroll
    End Sub

    Private Sub OnVScroll(ByVal sender As Object, ByVal e As EventArgs)
        If m_syncing OrElse (ScrollBarToSync <> ScrollBars.Vertical AndAlso ScrollBarToSync <> ScrollBars.Both) Then Return
        Dim source As RichTextBox = CType(sender, RichTextBox)
        Dim firstLine As Integer = source.GetLineFromCharIndex(source.GetCharIndexFromPosition(New Point(1, 1)))
        m_syncing = True
        Try
            For Each target As RichTextBox In m_controls
                If target Is source Then Continue For
                Dim charIndex As Integer = target.GetFirstCharIndexFromLine(firstLine)
                If charIndex < 0 Then Continue For
                target.SelectionStart = charIndex
                target.SelectionLength = 0
                target.ScrollToCaret()
            Next
        Finally
            m_syncing = False
        End Try
    End Sub

End Class
