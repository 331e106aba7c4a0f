' Lays out and drives the node property page: it sizes the description box and the parameter and
' condition grids, shows right-click remove menus and cell tooltips, and edits the conditional
' colour ranges. The ranges live in m_ranges, keyed by an operator ("<", "=" or "<=") followed by
' a value, and each key maps to a colour. RefreshConditionalColor draws that table as a row of
' buttons, and the selected button is marked by a non-regular font. SetNewConditionalLook turns
' the same table into the cloned node's conditional looks. Each edit to a range sets Dirty.
Imports DevComponents.DotNetBar

Partial Public Class KNNodePropertyPage
    Inherits System.Windows.Forms.UserControl

#Region "Class member declarations"
#End Region

#Region "Event delegates declaration"
    Public Delegate Sub BeforeUpdateEventHandler(ByVal node As KNNode)
    Public Delegate Sub AfterUpdateEventHandler(ByVal node As KNNode)
    ''' <summary>
    ''' Unlike the two handlers above, this handler type also receives the sender.
    ''' </summary>
    Public Delegate Sub OnNodeImpactAnalysisChangeEventHandler(ByVal sender As Object, ByVal node As KNNode)
#End Region

#Region "Class custom exception handler implementation"
''' <summary>
''' Its method has the signature of a thread-exception handler, and its empty body does nothing with
''' the exception it receives.
''' </summary>
Private Class CustomExceptionHandler
    Public Sub OnThreadException(ByVal sender As Object, ByVal t As System.Threading.ThreadExceptionEventArgs)
    End Sub
End Class
#End Region

#Region "Dirty property"
#End Region

#Region "Helper functions"

#Region "Resize the content rich textbox"
    ''' <summary>
    ''' Sets the description box to a height that follows its line count and relays out the explorer
    ''' bar only when that height changes. For example, 3 lines give 80, 7 lines give 140 and 12
    ''' lines give 200. Any exception is swallowed, so a resize never fails.
    ''' </summary>
    Private Sub ResizeContent()

        Try
            'Save current height
            Dim currentHeight As Integer = txtContent.Height
            ' The caret position is saved because changing the height and relaying out can move
            ' it; it is put back at the end.
            Dim currentStart As Integer = txtContent.SelectionStart
            'Resize description
            If txtContent.Lines.Length > 10 Then
                txtContent.Height = 200
            ElseIf txtContent.Lines.Length > 4 Then
                ' This gives 20 pixels per line. It meets the other branches at 5 lines (100) and
                ' at 10 lines (200), so there is no jump at either boundary.
                txtContent.Height = 20 * txtContent.Lines.Length
            Else
                txtContent.Height = 80
            End If

            If (txtContent.Height <> currentHeight) Then
                ExplorerBarNodeProperty.RecalcLayout()
            End If

            'Restore last state
            txtContent.Enabled = True
            txtContent.SelectionStart = currentStart

        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Resize a grid"
    ''' <summary>
    ''' Splits the client width evenly across the columns, gives the rounding remainder to the last
    ''' column, and sets the height to fit the rows, up to 13 row-heights. It requires
    ''' TableStyles(0) to hold at least in_colCount column styles; any failure is caught.
    ''' </summary>
    Private Sub ResizeGrid(ByVal in_grd As DataGrid, ByVal in_rowCount As Integer, ByVal in_colCount As Integer)
        Dim totalWidth As Integer

        Try
            'Save current width
            totalWidth = in_grd.ClientRectangle.Size.Width

            'Resize grid
            For i As Integer = 0 To in_colCount - 2
                ' For a width of 300 and 3 columns, each of the first two columns gets CInt(100 -
                ' 1) = 99.
                in_grd.TableStyles(0).GridColumnStyles(i).Width = CInt((totalWidth / in_colCount) - 1.0)
            Next

            ' The last column takes what is left: CInt(300 - 99*2 - 1) = 101, so the columns fill
            ' the width without a gap.
            in_grd.TableStyles(0).GridColumnStyles(in_colCount - 1).Width = CInt(totalWidth - ((totalWidth / in_colCount) - 1.0) * (in_colCount - 1) - 1.0)

            ' The default-parameter grid reserves two extra rows, and the other grids reserve
            ' three. With a row height of 16 and 4 rows, that gives 16*6+5 = 101 for this grid and
            ' 16*7+5 = 117 for the others. More than 10 rows always gives 13 row-heights plus 5.
            If grdParameter.Name = in_grd.Name Then
                in_grd.Height = in_grd.TableStyles(0).PreferredRowHeight * IIf(in_rowCount > 10, 13, in_rowCount + 2) + 5
            Else
                in_grd.Height = in_grd.TableStyles(0).PreferredRowHeight * IIf(in_rowCount > 10, 13, in_rowCount + 3) + 5
            End If

            in_grd.Refresh()
            ExplorerBarNodeProperty.RecalcLayout()
        Catch ex As Exception
            totalWidth = 0
        End Try
    End Sub
#End Region

#End Region

#Region "Main thread events"

#Region "Default Parameters Grid Resize"
    ''' <summary>
    ''' Resizing is skipped until a cloned node is loaded, because the row count comes from that
    ''' node's parameter collection.
    ''' </summary>
    Private Sub grdParameter_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdParameter.Resize

        'If reader variables are set, resize grid
        If Not m_clonedNode Is Nothing Then

            'Resize description
            ResizeContent()

            'Set reader parameters
            If m_clonedNode Is Nothing Then
                ResizeGrid(grdParameter, 1, 3)
            Else
                ResizeGrid(grdParameter, m_clonedNode.DefaultParemeters.Count, 3)
            End If
        End If
    End Sub
#End Region

#Region "Custom Parameters Grid Resize"
    Private Sub grdCustParameter_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdCustParameter.Resize

        'If reader variables are set, resize grid
        If Not m_clonedNode Is Nothing Then

            'Resize description
            ResizeContent()

            'Set reader parameters
            If m_clonedNode Is Nothing Then
                ResizeGrid(grdCustParameter, 1, 3)
            Else
                ResizeGrid(grdCustParameter, m_clonedNode.CustomParemeters.Count, 3)
            End If
        End If
    End Sub
#End Region

#Region "Condition Tab"

    ''' <summary>
    ''' Sizes the condition grid with four columns, using the section count as the row count.
    ''' </summary>
    Private Sub grdCondition_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_conditionDataGrid.Resize
        If Not m_sections Is Nothing Then
            If m_sections Is Nothing Then
                ResizeGrid(m_conditionDataGrid, 1, 4)
            Else
                ResizeGrid(m_conditionDataGrid, m_sections.Count, 4)
            End If
            
        End If
    End Sub

#End Region

#Region "Default Parameter Grid Mouse Up"
    ''' <summary>
    ''' A right-click on a data row of the default-parameter grid opens the shared parameter menu.
    ''' Header hits (row -1) and clicks past the last parameter are ignored.
    ''' </summary>
    Private Sub grdParameter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdParameter.MouseUp

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim mouseHits As DataGrid.HitTestInfo

            mouseHits = Me.grdParameter.HitTest(e.X, e.Y)

            If mouseHits.Row >= 0 And mouseHits.Row < m_clonedNode.DefaultParemeters.Count Then
                'Set Remove menu
                mnuParameter.MenuItems(0).Text = String.Format(Startup.GetLocalizedString("strRemove1"), m_clonedNode.DefaultParemeters.Item(mouseHits.Row).Name)
                ' Default parameters can't be removed, so the remove item shows the parameter name
                ' but stays disabled.
                mnuParameter.MenuItems(0).Enabled = False

                'Set selection and new rows
                indexToRemove = mouseHits.Row
                ' indexToRemove and customParamSelected are shared with the menu's handlers, which
                ' use them to tell which list and which row the remove item targets.
                customParamSelected = False

                'Show the popup menu
                mnuParameter.Show(Me.grdParameter, New Point(e.X, e.Y))
            End If
        End If

    End Sub
#End Region

#Region "Custom Parameter Grid Mouse up"
    ''' <summary>
    ''' Same as the default-parameter handler, but the remove item is enabled here unless the page
    ''' is read-only.
    ''' </summary>
    Private Sub grdCustParameter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdCustParameter.MouseUp

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim mouseHits As DataGrid.HitTestInfo

            mouseHits = Me.grdCustParameter.HitTest(e.X, e.Y)

            If mouseHits.Row >= 0 And mouseHits.Row < m_clonedNode.CustomParemeters.Count Then
                'Set Remove menu
                mnuParameter.MenuItems(0).Text = String.Format(Startup.GetLocalizedString("strRemove1"), m_clonedNode.CustomParemeters.Item(mouseHits.Row).Name)
                mnuParameter.MenuItems(0).Enabled = Not m_readOnly

                'Set selection and new rows
                indexToRemove = mouseHits.Row
                customParamSelected = True

                'Show the popup menu
                mnuParameter.Show(Me.grdCustParameter, New Point(e.X, e.Y))

            End If
        End If

    End Sub
#End Region

#Region "Condition grid mouse up"
    ''' <summary>
    ''' Stores the clicked row in the same indexToRemove field that the parameter menus use, so the
    ''' value always reflects whichever grid was right-clicked last.
    ''' </summary>
    Private Sub grdCondition_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_conditionDataGrid.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Right Then

            Dim mouseHits As DataGrid.HitTestInfo
            mouseHits = m_conditionDataGrid.HitTest(e.X, e.Y)

            If mouseHits.Row >= 0 And mouseHits.Row < m_sections.Count Then
                indexToRemove = mouseHits.Row

                mnuCondition.Show(m_conditionDataGrid, New Point(e.X, e.Y))
            End If
        End If
    End Sub

    Private Sub ExplorerBarNodeProperty_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles ExplorerBarNodeProperty.ControlRemoved

    End Sub

#End Region

#End Region

#Region "Handle Resize of KNNodeProperty"
    ''' <summary>
    ''' Keeps the control at least 20 pixels wide.
    ''' </summary>
    Private Sub KNNodePropertyPage_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.Width < 20 Then Me.Width = 20
    End Sub
#End Region

#Region "Handle reize of History tab"
    Private Sub grdHistoryParameter_Resize(ByVal sender As Object, ByVal e As System.EventArgs)

        If Not m_revisions Is Nothing Then

            'Find the revision content
            For Each rev As DranoTo.KNNode In m_revisions
                If CStr(rev.CurrentRevision) = cboRevisions.Text Then Exit For
            Next

        End If

    End Sub
#End Region

#Region "cmdResetDisplay_Click"
    ''' <summary>
    ''' Resets the block's display settings to fixed defaults and rebinds the property grid so it
    ''' shows the new values.
    ''' </summary>
    Private Sub cmdResetDisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdResetDisplay.Click
        With m_designMapNode.DisplayProperty

            .BorderColor = Color.Black
            .BorderDashStyle = Drawing2D.DashStyle.Solid
            .BorderWidth = 1
            .BlockColor = Color.White
            .Font = New Font("Microsoft Sans Serif", 12, FontStyle.Regular, GraphicsUnit.Pixel)
            .GradientColor = Color.Gray
            .GradientMode = Drawing2D.LinearGradientMode.ForwardDiagonal
            .ShowGradient = False
            .TextColor = Color.Black

        End With
        ' Setting SelectedObject again makes the property grid re-read the values that were just
        ' changed.
        propDisplay.SelectedObject = m_designMapNode.DisplayProperty

        'Reassigns property
        m_designMapNode.DisplayProperty = propDisplay.SelectedObject
    End Sub
#End Region

#Region "txtContent_LinkClicked"
    Private Sub txtContent_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles txtContent.LinkClicked
        ' The link text is started as a process, so the shell opens it with whatever handles that
        ' kind of link.
        System.Diagnostics.Process.Start(e.LinkText)
    End Sub
#End Region


#Region "lblNewConditionColor_LinkClicked"
    ''' <summary>
    ''' Adds a range through the colour dialog, which starts at white and "&lt;=0". The expression
    ''' must not be empty, because conditions are built from it. Before the new key is stored, the
    ''' other operators for the same value are removed, so each value keeps at most one operator.
    ''' For example, adding "&lt;=5" drops "&lt;5" and "=5", and adding "=5" drops "&lt;=5" and
    ''' "&lt;5". RefreshConditionalColor and SetNewConditionalLook rely on this when they look a
    ''' value up under each operator in turn.
    ''' </summary>
    Private Sub lblNewConditionColor_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblNewConditionColor.LinkClicked
        If txtExpression.Text <> "" Then
            Dim dlg As New frmConditionalColor
            dlg.Color = System.Drawing.Color.White
            dlg.Range = "<=0"
            If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                If dlg.Range.IndexOf("<=") >= 0 Then
                    m_ranges.Remove("<" & dlg.Range.Substring(2).Trim())
                    m_ranges.Remove("=" & dlg.Range.Substring(2).Trim())
                Else
                    m_ranges.Remove("<=" & dlg.Range.Substring(1).Trim())
                    ' A key that starts with "=" is the equality operator, so the one left to
                    ' remove is "<".
                    If dlg.Range.IndexOf("=") = 0 Then
                        m_ranges.Remove("<" & dlg.Range.Substring(1).Trim())
                    Else
                        m_ranges.Remove("=" & dlg.Range.Substring(1).Trim())
                    End If

                End If
                m_ranges.Item(dlg.Range) = dlg.Color
                Dirty = True
                RefreshConditionalColor()
            End If
        Else
            Startup.KNMsgBox("ExpressionIsEmpty")
            txtExpression.Focus()
        End If
    End Sub
#End Region

#Region "lblRemoveConditionalColor_LinkClicked"
    ''' <summary>
    ''' Removes every range whose button has a non-regular font, that is, the button selected in
    ''' btnRanges_Click.
    ''' </summary>
    Private Sub lblRemoveConditionalColor_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblRemoveConditionalColor.LinkClicked
        For Each ctrl As Control In panelRange.Controls
            If TypeOf (ctrl) Is Button Then
                If ctrl.Font.Style Then
                    m_ranges.Remove(ctrl.Text)
                    Dirty = True
                End If
            End If
        Next
        RefreshConditionalColor()
    End Sub
#End Region

#Region "RefreshConditionalColor"
    ''' <summary>
    ''' Rebuilds the range buttons from m_ranges in ascending order, followed by one unlabelled
    ''' button in the block's default colour. Ordering is numeric while every key's value is
    ''' numeric. As soon as one key is not numeric, ordering becomes textual on the quote-stripped
    ''' values. Each sorted value is then mapped back to its key by trying "&lt;", then "=", then
    ''' "&lt;=", which relies on the single-operator-per-value rule kept by the add and change
    ''' handlers.
    ''' </summary>
    Private Sub RefreshConditionalColor()
        Dim btnWidth, numberOfButton As Integer
        Dim doSort As Boolean = True

        ' The arrays hold one slot per range. When the table is empty they still get one slot, so
        ' the arrays are never zero-length.
        Dim valueInSortFormat As Double() = New Double((IIf(m_ranges.Count > 0, m_ranges.Count - 1, 0))) {}
        Dim valueInStringFormat As String() = New String((IIf(m_ranges.Count > 0, m_ranges.Count - 1, 0))) {}

        panelRange.Controls.Clear()

        ' The panel is cleared before this check, so with no node loaded it stays empty.
        If m_clonedNode Is Nothing Or m_designMapNode Is Nothing Then Exit Sub

        ' Each button gets an equal share of the panel, with one extra share for the default
        ' button. For example, a width of 400 and 3 ranges gives 100 each.
        btnWidth = CInt(panelRange.Width / (m_ranges.Count + 1))
        Dim colorEnumerator = m_ranges.GetEnumerator
        numberOfButton = 0
        Do While colorEnumerator.MoveNext
            Dim key As String = colorEnumerator.Key
            If doSort Then
                ' A key is numeric if the text after a one-character operator parses, or the text
                ' after "<=" parses. This covers "<5", "=5" and "<=5".
                If IsNumeric(key.Substring(1)) OrElse IsNumeric(key.Substring(2)) Then
                    If key.IndexOf("<=") >= 0 Then
                        valueInSortFormat(numberOfButton) = Single.Parse(key.Substring(2))
                        valueInStringFormat(numberOfButton) = key.Substring(2).Replace("""", "")
                    Else
                        valueInSortFormat(numberOfButton) = Single.Parse(key.Substring(1))
                        valueInStringFormat(numberOfButton) = key.Substring(1).Replace("""", "")
                    End If

                    GoTo nextKey
                End If
            End If

            If key.IndexOf("<=") >= 0 Then
                valueInStringFormat(numberOfButton) = key.Substring(2).Replace("""", "")
            Else
                valueInStringFormat(numberOfButton) = key.Substring(1).Replace("""", "")
            End If
            ' Once a non-numeric key is seen, doSort stays False. Later keys skip the numeric test
            ' and only store their text value.
            doSort = False
nextKey:
            numberOfButton += 1
        Loop

        If doSort Then
            Array.Sort(valueInSortFormat)
        Else
            Array.Sort(valueInStringFormat)
        End If

        numberOfButton = 0
        If m_ranges.Count > 0 Then
            If doSort Then


                For Each num As Double In valueInSortFormat
                    ' The value is formatted back with up to three decimals to rebuild the key
                    ' text, so 5 becomes "5" and 2.5 becomes "2.5".
                    Dim numString As String = num.ToString("0.###")
                    'Create a new range button
                    If Not m_ranges("<" & numString) Is Nothing Then
                        panelRange.Controls.Add(CreateButtonOnPanel(m_ranges("<" & numString), "<" & numString, btnWidth, numberOfButton))
                    ElseIf Not m_ranges("=" & numString) Is Nothing Then
                        panelRange.Controls.Add(CreateButtonOnPanel(m_ranges("=" & numString), "=" & numString, btnWidth, numberOfButton))
                    Else
                        panelRange.Controls.Add(CreateButtonOnPanel(m_ranges("<=" & numString), "<=" & numString, btnWidth, numberOfButton))
                    End If
                    numberOfButton += 1
                Next
            Else

                For Each num As String In valueInStringFormat

                    'Create a new range button
                    If Not m_ranges("<" & num) Is Nothing Then
                        panelRange.Controls.Add(CreateButtonOnPanel(m_ranges("<" & num), "<" & num, btnWidth, numberOfButton))
                    ElseIf Not m_ranges("=" & num) Is Nothing Then
                        panelRange.Controls.Add(CreateButtonOnPanel(m_ranges("=" & num), "=" & num, btnWidth, numberOfButton))
                    Else
                        panelRange.Controls.Add(CreateButtonOnPanel(m_ranges("<=" & num), "<=" & num, btnWidth, numberOfButton))
                    End If
                    numberOfButton += 1
                Next
            End If
        End If

        'Draw the last one
        panelRange.Controls.Add(CreateButtonOnPanel(m_designMapNode.DisplayProperty.BlockColor, "", btnWidth, numberOfButton))

        panelRange.Refresh()

    End Sub
#End Region

#Region "Create the butotn on the panel"
    ''' <summary>
    ''' Makes one flat, full-height range button at slot in_num. Its left edge is in_num times the
    ''' width, and its click goes to btnRanges_Click, which marks it as selected.
    ''' </summary>
    Private Function CreateButtonOnPanel(ByVal in_color As Color, ByVal in_text As String, _
                                               ByVal in_width As Integer, ByVal in_num As Integer) As Button

        Dim ran As New Button
        With ran
            .Height = panelRange.Height
            .Width = in_width
            .Top = 0
            .Left = in_num * in_width
            .FlatStyle = FlatStyle.Flat
            .BackColor = in_color
            .Text = in_text
            .Visible = True
        End With
        AddHandler ran.Click, AddressOf btnRanges_Click
        Return ran

    End Function
#End Region

#Region "panelRange_SizeChanged"
    ''' <summary>
    ''' Repositions the buttons by index after a size change. Each left edge is computed from the
    ''' full width rather than by adding rounded widths, so rounding does not build up. For example,
    ''' 400 pixels and 3 ranges give lefts of 0, 100, 200 and 300.
    ''' </summary>
    Private Sub panelRange_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelRange.SizeChanged

        Dim count As Integer = 0
        For Each ctrl As Control In panelRange.Controls
            If TypeOf (ctrl) Is Button Then
                ctrl.Left = CInt((count * panelRange.Width) / (m_ranges.Count + 1))
                ctrl.Width = CInt(panelRange.Width / (m_ranges.Count + 1))
                count += 1
            End If
        Next

    End Sub
#End Region

#Region "btnRanges_Click"
    ''' <summary>
    ''' Marks the clicked button bold and underlined and sets every other button back to regular.
    ''' That font style is the only record of which range is selected. Change and remove are enabled
    ''' only for labelled buttons, so the trailing default-colour button can't be edited.
    ''' </summary>
    Private Sub btnRanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim currentRange As Button

        For Each ctrl As Control In panelRange.Controls
            If TypeOf (ctrl) Is Button Then
                currentRange = ctrl
                If ctrl Is sender Then
                    'Draw new button
                    currentRange.Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Bold Or FontStyle.Underline, GraphicsUnit.Pixel)
                    lblChangeConditionalColor.Enabled = (currentRange.Text <> "")
                    lblRemoveConditionalColor.Enabled = (currentRange.Text <> "")
                Else
                    'Unselect old button
                    currentRange.Font = New Font(FontFamily.GenericSansSerif, 12, FontStyle.Regular, GraphicsUnit.Pixel)
                End If
            End If
        Next
    End Sub
#End Region

#Region "lblChangeConditionalColor_LinkClicked"
    ''' <summary>
    ''' Loads the selected range into the dialog. If the user changes the range text, the old key is
    ''' removed first. The same operator cleanup used when adding then runs before the colour is
    ''' stored under the new key.
    ''' </summary>
    Private Sub lblChangeConditionalColor_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblChangeConditionalColor.LinkClicked
        Dim currentRange As Button
        Dim oldRange As String = ""

        Dim dlg As New frmConditionalColor
        For Each ctrl As Control In panelRange.Controls
            If TypeOf (ctrl) Is Button Then
                currentRange = ctrl
                If currentRange.Font.Style Then
                    dlg.Color = m_ranges.Item(currentRange.Text)
                    dlg.Range = currentRange.Text
                    oldRange = currentRange.Text
                End If
            End If
        Next

        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            If dlg.Range <> oldRange Then
                m_ranges.Remove(oldRange)
            End If
            If dlg.Range.IndexOf("<=") >= 0 Then
                m_ranges.Remove("<" & dlg.Range.Substring(2).Trim())
                m_ranges.Remove("=" & dlg.Range.Substring(2).Trim())
            Else
                m_ranges.Remove("<=" & dlg.Range.Substring(1).Trim())
                If dlg.Range.IndexOf("=") = 0 Then
                    m_ranges.Remove("<" & dlg.Range.Substring(1).Trim())
                Else
                    m_ranges.Remove("=" & dlg.Range.Substring(1).Trim())
                End If
            End If
            m_ranges.Item(dlg.Range) = dlg.Color
            RefreshConditionalColor()
            Dirty = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds the cloned node's conditional looks from m_ranges, after clearing the old ones. The
    ''' expression first has each parameter's formatted text replaced with "$" and the parameter's
    ''' ID. Looks are added in ascending value order, each as "((expr)op value)". For example, an
    ''' expression reduced to "$7" with range "&lt;5" gives "(($7)&lt;5)". When any value is not
    ''' numeric, values are sorted as text and quoted in the condition, as in "(($7)&lt;""abc"")".
    ''' </summary>
    Private Sub SetNewConditionalLook()
        Dim sExpression As String
        Dim newConditionApplies As Boolean = True

        Dim clBlockLook As KNBlockDynamicLook
        Dim iColorCount As Integer
        'Setup all coditional looks
        m_clonedNode.ConditionalLooks.Clear()

        sExpression = txtExpression.Text
        For Each paraSelect As KNParameter In m_clonedNode.Parameters
            sExpression = sExpression.Replace(paraSelect.FormatParameter, "$" & paraSelect.ID)
        Next

        ' Same key scan as RefreshConditionalColor, except that quotes are not stripped from the
        ' text values here.
        Dim valueInSortFormat As Double() = New Double((IIf(m_ranges.Count > 0, m_ranges.Count - 1, 0))) {}
        Dim valueInStringFormat As String() = New String((IIf(m_ranges.Count > 0, m_ranges.Count - 1, 0))) {}

        Dim colorEnumerator = m_ranges.GetEnumerator

        iColorCount = 0
        Do While colorEnumerator.MoveNext
            Dim key As String = colorEnumerator.Key
            If newConditionApplies Then
                If IsNumeric(key.Substring(1)) OrElse IsNumeric(key.Substring(2)) Then
                    If key.IndexOf("<=") >= 0 Then
                        valueInSortFormat(iColorCount) = Single.Parse(key.Substring(2))
                        valueInStringFormat(iColorCount) = key.Substring(2)
                    Else
                        valueInSortFormat(iColorCount) = Single.Parse(key.Substring(1))
                        valueInStringFormat(iColorCount) = key.Substring(1)
                    End If

                    GoTo nextKey
                End If
            End If

            newConditionApplies = False
            If key.IndexOf("<=") >= 0 Then
                valueInStringFormat(iColorCount) = key.Substring(2)
            Else
                valueInStringFormat(iColorCount) = key.Substring(1)
            End If
nextKey:
            iColorCount += 1
        Loop


        If newConditionApplies Then
            Array.Sort(valueInSortFormat)
            iColorCount = 0
            If m_ranges.Count > 0 Then
                For Each num As Double In valueInSortFormat
                    clBlockLook = New KNBlockDynamicLook(m_clonedNode)
                    Dim numString As String = num.ToString("0.###")
                    If Not m_ranges("<" & numString) Is Nothing Then
                        clBlockLook.Condition = "((" & sExpression & ")<" & numString & ")"
                        clBlockLook.BlockColor = m_ranges("<" & numString)
                    ElseIf Not m_ranges("=" & numString) Is Nothing Then
                        clBlockLook.Condition = "((" & sExpression & ")=" & numString & ")"
                        clBlockLook.BlockColor = m_ranges("=" & numString)
                    Else
                        clBlockLook.Condition = "((" & sExpression & ")<=" & numString & ")"
                        clBlockLook.BlockColor = m_ranges("<=" & numString)
                    End If
                    m_clonedNode.ConditionalLooks.Add(clBlockLook)
                    iColorCount += 1
                Next
            End If
        Else
            Array.Sort(valueInStringFormat)
            iColorCount = 0
            If m_ranges.Count > 0 Then
                For Each num As String In valueInStringFormat
                    clBlockLook = New KNBlockDynamicLook(m_clonedNode)

                    If Not m_ranges("<" & num) Is Nothing Then
                        clBlockLook.Condition = "((" & sExpression & ")<""" & num & """)"
                        clBlockLook.BlockColor = m_ranges("<" & num)

                    ElseIf Not m_ranges("=" & num) Is Nothing Then
                        clBlockLook.Condition = "((" & sExpression & ")=""" & num & """)"
                        clBlockLook.BlockColor = m_ranges("=" & num)


                    Else
                        clBlockLook.Condition = "((" & sExpression & ")<=""" & num & """)"
                        clBlockLook.BlockColor = m_ranges("<=" & num)

                    End If
                    m_clonedNode.ConditionalLooks.Add(clBlockLook)
                    iColorCount += 1
                Next
            End If

        End If
    End Sub

#Region "txtExpression_TextChanged"
    Private Sub txtExpression_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtExpression.TextChanged
        Me.Dirty = True
    End Sub
#End Region

#Region "lblInsertParameter_LinkClicked"
    Private Sub lblInsertParameter_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblInsertParameter.LinkClicked
        If Not (cboParameters.SelectedItem Is Nothing) Then
            ' Inserts the selected parameter at the caret by going through the clipboard, which
            ' replaces whatever the clipboard held before.
            Clipboard.SetDataObject(cboParameters.SelectedItem)
            txtExpression.Paste()
        End If
    End Sub
#End Region

#Region "cboRatio_SelectedIndexChanged"
    Private Sub cboRatio_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboRatio.SelectedIndexChanged
        Try
            ' "150%" becomes a zoom factor of 150. Text that doesn't parse leaves the zoom
            ' unchanged, because the exception is swallowed.
            Dim iRatio As Integer = CInt(Integer.Parse(cboRatio.Text.Replace("%", "")))
            knHistory.ZoomFactor = iRatio
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "txtConditionParaName_LostFocus"
    Private Sub txtConditionParaName_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_conditionParamNameTextBox.LostFocus
        ' The condition name is written when there is no condition parameter, or when the trimmed
        ' text differs from that parameter's name.
        If m_clonedNode.ConditionParameter Is Nothing OrElse _
            m_conditionParamNameTextBox.Text.Trim <> m_clonedNode.ConditionParameter.Name.Trim Then
            m_clonedNode.ConditionName = m_conditionParamNameTextBox.Text.Trim
            Me.Dirty = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The last hovered cell is kept as (column, row), so the tooltip is updated only when the
    ''' pointer enters a different cell.
    ''' </summary>
    Private Sub grdCustParameter_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdCustParameter.MouseMove
        Dim ht As DataGrid.HitTestInfo = grdCustParameter.HitTest(e.X, e.Y)
        If ht.Column <> custParameterSelectedCell.X Or ht.Row <> custParameterSelectedCell.Y Then
            custParameterSelectedCell = New Point(ht.Column, ht.Row)
            dataGrid_MouseMove(grdCustParameter, custParameterSelectedCell)
        End If
    End Sub

    Private Sub grdParameter_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdParameter.MouseMove
        Dim ht As DataGrid.HitTestInfo = grdParameter.HitTest(e.X, e.Y)
        If ht.Column <> parameterSelectedCell.X Or ht.Row <> parameterSelectedCell.Y Then
            parameterSelectedCell = New Point(ht.Column, ht.Row)
            dataGrid_MouseMove(grdParameter, parameterSelectedCell)
        End If
    End Sub

    ''' <summary>
    ''' Shows the hovered cell's text as the grid tooltip. It clears the tooltip over headers
    ''' (negative indexes), over rows past the data source's count, and on any error, such as a data
    ''' source that isn't a CollectionBase.
    ''' </summary>
    Private Sub dataGrid_MouseMove(ByVal sender As DataGrid, ByVal cell As Point)

        Try
            If cell.Y < 0 Or cell.X < 0 Or cell.Y >= CType(sender.DataSource, CollectionBase).Count Then
                ToolTipProperty.SetToolTip(sender, "")
            Else
                ToolTipProperty.SetToolTip(sender, sender(cell.Y, cell.X).ToString)
            End If
        Catch ex As Exception
            ToolTipProperty.SetToolTip(sender, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the checkbox state into the design node's auto-update flag once a design node is
    ''' loaded.
    ''' </summary>
    Private Sub OnAutoUpdateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoUpdate.CheckStateChanged
        If Not Me.m_designMapNode Is Nothing Then
            Me.m_designMapNode.AutoUpdate = chkAutoUpdate.Checked
        End If
    End Sub
End Class '<-- Partial class KNNodePropertyPage
