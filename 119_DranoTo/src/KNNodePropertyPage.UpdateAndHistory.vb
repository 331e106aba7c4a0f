' Backs a node property page with an edit-and-commit cycle plus read-only history views. Edits go
' into a cloned node, m_clonedNode, and the Dirty flag is set; only UpdateNode writes the clone
' back to the design map node. After a successful update or a discard, the clone is rebuilt from
' the stored node. The History, Link History and Appearance tabs are filled only when their tab is
' selected. m_revisions and m_linkLogs cache the data behind those tabs, and the selection
' handlers index into them, so each tab must be loaded before its list is used.
Option Strict Off
Option Explicit On 

Imports DevComponents.DotNetBar
Imports Microsoft.VisualBasic
Imports System.Drawing

Partial Public Class KNNodePropertyPage
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Copies the editor's plain text and RTF into the clone, but only when either differs, so
    ''' reloading the same content does not mark the page dirty. The content area is resized on
    ''' every change, including unchanged ones.
    ''' </summary>
    Private Sub txtContent_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtContent.TextChanged
        If Not m_clonedNode Is Nothing Then
            If m_clonedNode.DisplayText <> txtContent.Text _
                    Or m_clonedNode.Rtf <> txtContent.Rtf Then
                m_clonedNode.DisplayText = txtContent.Text
                m_clonedNode.Rtf = txtContent.Rtf
                Me.Dirty = True
            End If

            ResizeContent()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same checks as an explicit update, so a rejected update leaves the page as it is.
    ''' </summary>
    Private Sub cmdAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_acceptButton.Click
        Me.UpdateNode()
    End Sub

    ''' <summary>
    ''' Returns the first clashing parameter name, or an empty string when there is none; UpdateNode
    ''' treats any non-empty result as a reason to refuse the update. Clashes within the custom list
    ''' are checked first. Custom names are then compared to default names without regard to case,
    ''' and the default's spelling is returned: custom "Cost" against default "COST" gives "COST".
    ''' </summary>
    Private Function FinDuplicateParamNames() As String
        Dim cur_param As KNParameter
        Dim cur_default_param As KNParameter
        Dim result As String

        result = m_clonedNode.CustomParemeters.FindDuplicateName
        If result = "" Then
            For Each cur_param In m_clonedNode.CustomParemeters
                For Each cur_default_param In m_clonedNode.DefaultParemeters
                    If cur_default_param.Name.ToUpper = cur_param.Name.ToUpper Then
                        Return cur_default_param.Name
                    End If
                Next
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Commits the clone to the design map node and returns False when the update is refused. That
    ''' happens when the stored node has a newer revision, when a parameter name is duplicated, or
    ''' when the check-out is cancelled. In test mode the revision check and the check-out are
    ''' skipped. On success the page is rebuilt from a fresh clone of the stored node, so later
    ''' edits never touch the object just committed.
    ''' </summary>
    Private Function UpdateNode() As Boolean
        Dim newNode As KNNode
        Dim condition As KNCondition
        Dim dup_name As String

        If Not m_testMode Then
            ' Fetches the node's current state from the cache so its latest revision can be
            ' compared with the revision this page was opened on.
            newNode = g_nodeCache.GetNode(m_designMapNode.ID, False, True)

            If Not newNode Is Nothing Then
                ' Another revision was committed after this page loaded: local edits are thrown
                ' away and the page is reloaded through the DesignMapNode setter instead of
                ' overwriting the newer data.
                If newNode.LatestRevision > m_designMapNode.Revision Then
                    KNMsgBox("NodeOutOfDateCannotUpdate", m_designMapNode.KNNode.ShortText)
                    m_dirty = False
                    m_clonedNode = Nothing
                    Me.DesignMapNode = m_designMapNode

                    Return False
                End If
            End If
        End If

        dup_name = Me.FinDuplicateParamNames
        If dup_name <> "" Then
            KNMsgBox("DuplicateParameterName", dup_name)

            Return False
        End If

        ' Check out the node. If cancelled then exit
        If Not m_testMode AndAlso Not m_designMapNode.CanCheckOutAllAffected(m_clonedNode, False) Then Return False

        ' m_updating stays set and both buttons stay disabled until the rebuild below finishes, so
        ' the intermediate binding and text changes are not treated as user edits.
        m_updating = True
        m_acceptButton.Enabled = False
        m_discardButton.Enabled = False

        ' Make the cloned node parameters refelect what's in the string
        ' The only time we should lose something is if the node in the db
        '   is checked out. In that case, the current node will have a new revision
        '   and when we call checkin, it will be replaced by the node in the db
        m_clonedNode.MergeparametersFromSubLists()

        ' BeforeUpdate listeners see the clone after the parameters are merged but before the
        ' editor text and condition grid are copied into it.
        RaiseEvent BeforeUpdate(m_clonedNode)

        ' The editor content is copied again here because data-binding may not have pushed the
        ' last keystrokes into the clone.
        m_clonedNode.Rtf = txtContent.Rtf
        m_clonedNode.DisplayText = txtContent.Text
        Me.CollectCondition()
        SetNewConditionalLook()

        ' After this call the stored node is the source of truth, so the clone is replaced with a
        ' fresh copy of it and the name box is rebound to that copy.
        m_designMapNode.Update(m_clonedNode, True)
        m_clonedNode = m_designMapNode.KNNode.Clone
        SetupProperties()
        m_nameTextBox.DataBindings.Clear()
        txtContent.DataBindings.Clear()
        m_nameTextBox.DataBindings.Add("Text", m_clonedNode, "ShortText")
        m_modeTimeValueLabel.Text = m_clonedNode.TimeString

        ' When the stored RTF equals the plain text, the content was never formatted, so it is
        ' loaded as Text; otherwise the RTF is loaded to keep the formatting.
        If m_clonedNode.Rtf = m_clonedNode.DisplayText Then
            txtContent.Text = m_clonedNode.DisplayText
        Else
            txtContent.Rtf = m_clonedNode.Rtf
        End If

        ' The condition sections are rebuilt from the stored condition string so the grid reflects
        ' what was saved, not the edited sections.
        condition = New KNCondition()
        condition.SetupCondition(m_clonedNode.Condition, m_clonedNode.Parameters)
        m_sections = condition.ConditionSections

        SetConditionTableStyle()
        Me.SetupCollapse()

        ' The cached revision list is dropped so the History tab reloads and includes the revision
        ' just created.
        m_revisions = Nothing
        m_updating = False
        Dirty = False
        RaiseEvent AfterUpdate(m_clonedNode)

        Return True
    End Function

    ''' <summary>
    ''' Turns the grid's condition sections back into a condition string and copies it into the
    ''' clone only when it changed.
    ''' </summary>
    Private Sub CollectCondition()
        Dim condition As KNCondition

        ' Collect the update condition from the grid
        condition = New KNCondition()
        condition.ConditionSections = m_sections
        If m_clonedNode.Condition <> condition.Condition Then
            m_clonedNode.Condition = condition.Condition
        End If
    End Sub

    ''' <summary>
    ''' Throws away edits by replacing the clone with a new copy of the stored node, rebinding both
    ''' text boxes to it and clearing Dirty.
    ''' </summary>
    Private Sub cmdDiscard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_discardButton.Click
        m_clonedNode = m_designMapNode.KNNode.Clone
        m_nameTextBox.DataBindings.Clear()
        txtContent.DataBindings.Clear()
        m_nameTextBox.DataBindings.Add("Text", m_clonedNode, "ShortText")
        txtContent.DataBindings.Add("Text", m_clonedNode, "DisplayText")
        SetupProperties()
        SetupCollapse()
        Me.Dirty = False
    End Sub

    ''' <summary>
    ''' Shows the rationale for the current revision against the one before it. The history list is
    ''' taken as ordered with the current revision last, so index Count - 2 is the previous one.
    ''' With zero or one entries the comparison starts from empty text.
    ''' </summary>
    Private Sub ShowRationale()
        If m_revisions Is Nothing Then
            m_revisions = m_clonedNode.GetHistory()
        End If

        Dim previousText As String
        If m_revisions IsNot Nothing AndAlso m_revisions.Count > 1 Then
            previousText = CType(m_revisions.Item(m_revisions.Count - 2), KNNode).FormatNode()
        Else
            previousText = ""
        End If
        m_clonedNode.ShowActionAnswers(previousText, m_clonedNode.FormatNode)
    End Sub

    ''' <summary>
    ''' Diffs the chosen revision against the revision listed just before it in the combo box. For
    ''' the first item revIdx is -1, so node stays Nothing and the revision is compared with itself.
    ''' Revision 0 entries never reach the list, so a non-positive revision clears the view.
    ''' </summary>
    Private Sub cboRevisions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboRevisions.SelectedIndexChanged
        Dim this_node As KNNode = Nothing
        Dim node As KNNode = Nothing

        Dim revIdx As Integer = cboRevisions.SelectedIndex - 1

        ' Finds the revision whose number, as text, matches the combo box text, which holds the
        ' selected revision number.
        For Each this_node In m_revisions
            If CStr(this_node.CurrentRevision) = cboRevisions.Text Then Exit For
        Next

        If revIdx <> -1 Then
            For Each node In m_revisions
                If node.CurrentRevision = cboRevisions.Items(revIdx) Then Exit For
            Next
        End If

        If Not this_node Is Nothing AndAlso this_node.CurrentRevision > 0 Then
            lblHistoryTime.Text = this_node.TimeString
            If Not this_node.LegacyObject Is Nothing Then
                If Not this_node.LegacyObject.Document Is Nothing Then
                    txtHistoryDocument.Text = this_node.LegacyObject.Document.Name
                Else
                    txtHistoryDocument.Text = GetLocalizedString("str_DocumentMissing")
                End If
            Else
                txtHistoryDocument.Text = ""
            End If
            If node Is Nothing Then
                knHistory.FromText = this_node.FormatNode
            Else
                knHistory.FromText = node.FormatNode
            End If
            knHistory.ToText = this_node.FormatNode
            knHistory.Diff()
            ' The rationale button is enabled only when this revision recorded action answers.
            btnHistoryRationale.Enabled = (this_node.ActionAnswers.Count > 0)
            ' The ratio box holds text such as "150%", which becomes 150. Text that is not a
            ' number makes Integer.Parse throw.
            Dim ratio As Integer = Integer.Parse(Me.cboRatio.Text.Replace("%", ""))
            ' The zoom is set to 100, messages are processed, and then the chosen ratio is
            ' applied. The ratio is therefore set as a change from 100 after the new diff text has
            ' been laid out.
            knHistory.ZoomFactor = 100
            Application.DoEvents()
            knHistory.ZoomFactor = ratio
        Else
            Me.CleanupHistory()
        End If
    End Sub

    ''' <summary>
    ''' Empties and disables the history view and runs Diff on two empty texts so the diff control
    ''' shows nothing.
    ''' </summary>
    Private Sub CleanupHistory()
        lblHistoryTime.Text = ""
        txtHistoryDocument.Text = ""
        btnHistoryRationale.Enabled = False
        cboRevisions.Enabled = False
        cboRatio.Enabled = False
        knHistory.FromText = ""
        knHistory.ToText = ""
        knHistory.Diff()

    End Sub

    ''' <summary>
    ''' Finds the selected revision by its number and counts its position, so the entry just before
    ''' it can serve as the earlier text for the rationale. The first entry has index 0 and is
    ''' compared with empty text.
    ''' </summary>
    Private Sub btnHistoryRationale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHistoryRationale.Click
        Dim this_node As KNNode = Nothing
        Dim this_index As Integer = 0

        For Each this_node In m_revisions
            If CStr(this_node.CurrentRevision) = cboRevisions.Text Then Exit For
            this_index += 1
        Next

        Dim previousText As String
        If this_index > 0 Then
            previousText = CType(m_revisions.Item(this_index - 1), KNNode).FormatNode()
        Else
            previousText = ""
        End If
        If Not this_node Is Nothing Then
            this_node.ShowActionAnswers(previousText, this_node.FormatNode())
        End If

    End Sub

    ''' <summary>
    ''' Loaded when the History tab is selected. It fills the combo box with every non-zero revision
    ''' number in history order. Selecting the last item raises SelectedIndexChanged, which shows
    ''' the newest revision's diff.
    ''' </summary>
    Private Sub LoadHistory()
        If m_clonedNode Is Nothing Then
            cboRevisions.Items.Clear()
            Me.CleanupHistory()

            Exit Sub
        Else
            cboRevisions.Enabled = True
            cboRatio.Enabled = True
        End If

        ' History is fetched once and cached in m_revisions until an update clears it.
        If m_revisions Is Nothing Then
            m_revisions = m_clonedNode.GetHistory
        End If
        If Not m_revisions Is Nothing Then
            Dim this_node As KNNode
            cboRevisions.Items.Clear()
            For Each this_node In m_revisions
                If this_node.CurrentRevision <> 0 Then cboRevisions.Items.Add(this_node.CurrentRevision)
            Next
            If cboRevisions.Items.Count > 0 Then
                cboRevisions.SelectedIndex = cboRevisions.Items.Count - 1
            Else
                Me.CleanupHistory()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loaded when the Link History tab is selected. It adds one list entry per link log, in the
    ''' order of m_linkLogs, so a list index is also an index into m_linkLogs; the selection
    ''' handlers depend on this.
    ''' </summary>
    Private Sub LoadLinkHistory()
        If m_clonedNode Is Nothing Then
            lstLinkHistory.Items.Clear()
            lblLinkHistoryName.Text = GetLocalizedString("strNotAvailable")
            lblLinkHistoryDate.Text = GetLocalizedString("strNotAvailable")
            lblLinkHistoryAction.Text = GetLocalizedString("strNotAvailable")
            lblLinkHistoryDirection.Text = GetLocalizedString("strNotAvailable")
            lstLinkHistory.Enabled = False
            btnLinkHistoryRational.Enabled = False

            Return
        End If

        Dim system As New KNSystem
        Dim logs As KNLinkLogs = system.GetLinkLogs
        Dim linkTypes As KNLinkTypes = system.GetLinkTypes
        m_linkLogs = logs.GetLinkLogsForNode(m_clonedNode)

        ' Labels are reset to "not available" before filling, so they show that text when there
        ' are no logs.
        lstLinkHistory.Items.Clear()
        lblLinkHistoryName.Text = GetLocalizedString("strNotAvailable")
        lblLinkHistoryDate.Text = GetLocalizedString("strNotAvailable")
        lblLinkHistoryAction.Text = GetLocalizedString("strNotAvailable")
        lblLinkHistoryDirection.Text = GetLocalizedString("strNotAvailable")

        For Each linkLog As KNLinkLog In m_linkLogs
            lstLinkHistory.Items.Add(linkTypes.GetLinkTypeByID(linkLog.LinkTypeID).Name)
        Next

        If lstLinkHistory.Items.Count > 0 Then
            lstLinkHistory.Enabled = True
            ' Selecting the first entry raises SelectedIndexChanged, which fills the detail labels
            ' for it.
            lstLinkHistory.SelectedIndex = 0
        Else
            lstLinkHistory.Enabled = False
            btnLinkHistoryRational.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Fills the detail labels for the selected link log; the list index matches the position in
    ''' m_linkLogs set up by LoadLinkHistory.
    ''' </summary>
    Private Sub lstLinkHistory_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstLinkHistory.SelectedIndexChanged
        If m_linkLogs Is Nothing OrElse lstLinkHistory.SelectedIndex < 0 Then Exit Sub

        Dim system As New KNSystem
        Dim linkTypes As KNLinkTypes = system.GetLinkTypes

        Dim linklog As KNLinkLog = CType(m_linkLogs(lstLinkHistory.SelectedIndex), KNLinkLog)
        lblLinkHistoryDate.Text = KNTime.GetTimeFormSecond(linklog.ActionTime)
        ' The link counts as incoming when this node is its target, otherwise as outgoing.
        lblLinkHistoryDirection.Text = IIf(m_clonedNode.ID = linklog.ToNodeID, "IN", "OUT")
        lblLinkHistoryName.Text = g_users.GetUserByID(linklog.UserID).Name
        If linklog.IsAdd Then
            lblLinkHistoryAction.Text = GetLocalizedString("strCreate")
        ElseIf linklog.FromNodeRevision = 0 And linklog.ToNodeRevision = 0 Then
            Dim answers As ArrayList = linklog.GetEventAnswerCollection
            If answers.Count > 0 Then
                Dim answer As ActionAnswer = CType(answers(0), ActionAnswer)
                If answer Is Nothing Then
                    lblLinkHistoryAction.Text = GetLocalizedString("strOther")
                Else
                    lblLinkHistoryAction.Text = answer.Answer
                End If
            End If
        Else
            lblLinkHistoryAction.Text = GetLocalizedString("strRemove")
        End If
        btnLinkHistoryRational.Enabled = linklog.HasRational
    End Sub

    ''' <summary>
    ''' Builds a reason text naming the action, the link type (the selected list text) and the node
    ''' at the other end of the link, then shows the recorded answers. The page is hidden while the
    ''' answers dialog is open and shown again afterwards. Nothing is shown when the log has no
    ''' answers.
    ''' </summary>
    Private Sub btnLinkHistoryRational_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLinkHistoryRational.Click
        Dim system As New KNSystem
        If Not m_linkLogs Is Nothing AndAlso m_linkLogs.Count > 0 AndAlso Not lstLinkHistory.SelectedItem Is Nothing Then
            Dim linkTypes As KNLinkTypes = system.GetLinkTypes
            Dim nodeCache As KNNodeCache = system.GetNodeCache
            Dim actions As Actions = system.GetActions()
            Dim otherNode As KNNode

            Dim linklog As KNLinkLog = CType(m_linkLogs(lstLinkHistory.SelectedIndex), KNLinkLog)

            Dim answers As ArrayList
            Dim title As String = ""
            Dim reason As String
            Dim actionText As String
            actionText = IIf(linklog.IsAdd, GetLocalizedString("strActionCreate"), _
                    GetLocalizedString("strActionRemove"))
            ' Which end is the "other" node depends on direction. For an incoming link it is the
            ' source, looked up by FromNodeID; otherwise it is the target, looked up by ToNodeID.
            If m_clonedNode.ID = linklog.ToNodeID Then
                otherNode = nodeCache.GetNode(linklog.FromNodeID, False, False)
                reason = actionText & String.Format(GetLocalizedString("strLinkType"), lstLinkHistory.SelectedItem)
                reason &= String.Format(GetLocalizedString("strFromNode"), linklog.FromNodeID, otherNode.ShortText)
            Else
                otherNode = nodeCache.GetNode(linklog.ToNodeID, False, False)
                reason = actionText & String.Format(GetLocalizedString("strLinkType"), lstLinkHistory.SelectedItem)
                reason &= String.Format(GetLocalizedString("strToNode"), linklog.ToNodeID, otherNode.ShortText)
            End If
            answers = linklog.GetEventAnswerCollection
            If answers.Count > 0 Then
                Me.Visible = False
                actions.ShowActionAnswers(answers, title, reason)
                Me.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hosts ordinary controls inside the explorer bar groups by wrapping each one in a
    ''' ControlContainerItem. Inside a group, controls appear in the order they are added, so the
    ''' toolbar comes before the content box and the condition labels come before the grid.
    ''' </summary>
    Private Sub AddGroups()
        Dim parent As DevComponents.DotNetBar.ExplorerBarGroupItem
        Dim child As New DevComponents.DotNetBar.ControlContainerItem

        parent = CType(ExplorerBarNodeProperty.Groups("groupContent"), DevComponents.DotNetBar.ExplorerBarGroupItem)
        child.Control = KnRichTextControl1
        parent.SubItems.Add(child)

        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = txtContent
        parent.SubItems.Add(child)

        parent = CType(ExplorerBarNodeProperty.Groups("groupParameters"), DevComponents.DotNetBar.ExplorerBarGroupItem)
        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = grdParameter
        parent.SubItems.Add(child)

        parent = CType(ExplorerBarNodeProperty.Groups("groupCustParams"), DevComponents.DotNetBar.ExplorerBarGroupItem)
        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = grdCustParameter
        parent.SubItems.Add(child)

        parent = CType(ExplorerBarNodeProperty.Groups("groupCondition"), DevComponents.DotNetBar.ExplorerBarGroupItem)
        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = m_conditionNameLabel
        parent.SubItems.Add(child)

        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = m_conditionParamNameTextBox
        parent.SubItems.Add(child)

        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = m_conditionLabel
        parent.SubItems.Add(child)

        child = New DevComponents.DotNetBar.ControlContainerItem
        child.Control = m_conditionDataGrid
        parent.SubItems.Add(child)
    End Sub

    ''' <summary>
    ''' Builds the grid's column layout and binds it to m_sections. The mapping name has to match
    ''' the type name of the bound list, or the DataGrid ignores this style. Both operand columns
    ''' list every parameter's formatted name, so either side of a comparison can be a parameter.
    ''' This method runs again after each update with new sections; the AfterChange handler is
    ''' attached to each new sections object.
    ''' </summary>
    Private Sub SetConditionTableStyle()
        Dim tableStyle As DataGridTableStyle
        Dim combo As DataGridComboBoxColumn
        Dim param As KNParameter

        tableStyle = New DataGridTableStyle
        m_conditionDataGrid.TableStyles.Clear()
        tableStyle.MappingName = "KNConditionSections"

        combo = New DataGridComboBoxColumn(False)
        combo.MappingName = "MajorOperator"
        combo.HeaderText = GetLocalizedString("strLink")
        With combo.ColumnComboBox.Items
            .Clear()
            .Add("And")
            .Add("Or")
        End With
        combo.Width = 50
        ' The CheckEnableStatus callbacks decide, cell by cell, whether a combo can be edited and
        ' whether it is highlighted.
        AddHandler combo.CheckEnableStatus, AddressOf CheckLinkerEnable
        tableStyle.GridColumnStyles.Add(combo)

        combo = New DataGridComboBoxColumn(False)
        combo.MappingName = "Operand1"
        combo.HeaderText = GetLocalizedString("strName")
        combo.Width = 90
        With combo.ColumnComboBox.Items
            .Clear()
            For Each param In m_sections.Parameters
                .Add(param.FormatParameter())
            Next
        End With
        AddHandler combo.CheckEnableStatus, AddressOf CheckConditionValueEnable
        tableStyle.GridColumnStyles.Add(combo)

        combo = New DataGridComboBoxColumn(False)
        combo.MappingName = "MinorOperator"
        combo.HeaderText = GetLocalizedString("strOperator")
        combo.Width = 50
        With combo.ColumnComboBox.Items
            .Clear()
            .Add("=")
            .Add("<")
            .Add("<=")
            .Add(">")
            .Add(">=")
            .Add("<>")
        End With
        AddHandler combo.CheckEnableStatus, AddressOf CheckConditionValueEnable
        tableStyle.GridColumnStyles.Add(combo)

        combo = New DataGridComboBoxColumn(False)
        combo.MappingName = "Operand2"
        combo.HeaderText = GetLocalizedString("headerValue")
        combo.Width = 90
        With combo.ColumnComboBox.Items
            .Clear()
            For Each param In m_sections.Parameters
                .Add(param.FormatParameter())
            Next
        End With
        AddHandler combo.CheckEnableStatus, AddressOf CheckConditionValueEnable
        tableStyle.GridColumnStyles.Add(combo)

        tableStyle.RowHeadersVisible = False
        tableStyle.PreferredColumnWidth = 15
        Me.m_conditionDataGrid.TableStyles.Add(tableStyle)

        m_conditionDataGrid.DataSource = m_sections
        Me.ResizeGrid(m_conditionDataGrid, m_sections.Count, 4)

        ' Any change to a section marks the page dirty and resizes the grid to the new row count.
        AddHandler m_sections.AfterChange, AddressOf ConditionChanged

        If Not m_clonedNode.ConditionParameter Is Nothing Then
            m_conditionParamNameTextBox.Text = m_clonedNode.ConditionParameter.Name
        Else
            m_conditionParamNameTextBox.Text = ""
        End If
    End Sub

    Private Sub ConditionChanged(ByVal in_sec As KNConditionSection)
        Me.Dirty = True
        Me.ResizeGrid(m_conditionDataGrid, m_sections.Count, 4)
    End Sub

    ''' <summary>
    ''' Disables the link combo on every row when the page is read-only, and on the first row
    ''' otherwise. Any failure while deciding also disables it.
    ''' </summary>
    Private Sub CheckLinkerEnable(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        If m_sections Is Nothing Then Exit Sub

        Try
            If m_readOnly Then
                e.Enable = False

                Return
            Else
                ' There's only one linker and it must be the first one, which is always Nothing
                If e.RowNumber = 0 Then
                    e.Enable = False
                End If
            End If
        Catch ex As Exception
            e.Enable = False
        End Try
    End Sub

    ''' <summary>
    ''' Enables the name, operator and value combos only for existing rows that have a link
    ''' operator, plus the first row. Rows at or past the section count, such as the grid's new row,
    ''' stay disabled. Unsatisfied sections are highlighted.
    ''' </summary>
    Private Sub CheckConditionValueEnable(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        If m_sections Is Nothing Then Exit Sub

        Dim section As KNConditionSection

        Try
            If m_readOnly Then
                e.Enable = False

                Return
            Else
                If e.RowNumber >= m_sections.Count Then
                    e.Enable = False
                Else
                    section = m_sections(e.RowNumber)
                    If Not section Is Nothing Then
                        ' Enable row 0 even though there is no linker
                        e.Enable = (section.MajorOperator <> "") Or (e.RowNumber = 0)

                        ' Highlight with a variation of red the condition that is not satisfied
                        e.Highlight = Not section.IsSatisfied
                    Else
                        e.Enable = False
                    End If
                End If
            End If
        Catch ex As Exception
            e.Enable = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the node's legacy object through the application linker for its type, with a wait
    ''' cursor shown over the call. Nodes with no legacy object or no document do nothing.
    ''' </summary>
    Private Sub picOpenDocument_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnOpenDoc.Click
        Dim linker As ApplicationLinker
        Dim document As KNDocument

        If Not m_clonedNode Is Nothing AndAlso Not m_clonedNode.LegacyObject Is Nothing Then
            document = m_clonedNode.LegacyObject.Document
            If Not document Is Nothing AndAlso Not document.IsLogical() Then
                ' Note that we should get rid of the Not before document.islogical
                ' after we clean up all the bad connections
                Cursor = Cursors.WaitCursor
                CType(m_btnOpenDoc, Control).Cursor = Cursors.WaitCursor
                linker = g_applicationLinkers.GetApplicationLinker(m_clonedNode.LegacyObject.LegacyObjectType)
                If Not linker Is Nothing Then
                    linker.ShowObject(m_clonedNode.LegacyObject)
                End If
                CType(m_btnOpenDoc, Control).Cursor = Cursors.Hand
                Cursor = Cursors.Arrow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enables the reset button only when a node is loaded and the design map is not read-only. The
    ''' conditional color labels start disabled every time the tab is loaded.
    ''' </summary>
    Private Sub LoadDisplayTab()
        ' Load only if needed. We get away with this since LoadDisplayTab
        '   does not expect parameters, as the Load function does
        If m_clonedNode Is Nothing Then
            propDisplay.SelectedObject = Nothing
            cmdResetDisplay.Enabled = False
        Else
            cmdResetDisplay.Enabled = Not m_dmxReadOnly
        End If
        lblChangeConditionalColor.Enabled = False
        lblRemoveConditionalColor.Enabled = False
    End Sub

    ''' <summary>
    ''' Rebuilds the color ranges and the expression text from the clone's conditional looks. Each
    ''' look contributes the first section of its condition, keyed by operator plus value. Numbers
    ''' are normalised, so "&lt;" with "5.50" gives "&lt;5.5". Text values lose their quotes, so "="
    ''' with "High" in quotes gives "=High". The expression text comes from the last look's first
    ''' operand.
    ''' </summary>
    Private Sub RefreshConditionalParameters()
        Dim block As KNBlockDynamicLook
        Dim cond As New KNCondition
        Dim str_exp As String = ""
        Dim param As KNParameter
        Dim cond_section As KNConditionSection
        Dim tmp_value As Single

        m_ranges.Clear()
        If m_clonedNode Is Nothing Then
            txtExpression.Text = ""

            Return
        End If
        For Each block In m_clonedNode.ConditionalLooks
            cond.SetupCondition(block.Condition, m_clonedNode.Parameters)
            cond_section = cond.ConditionSections.Item(0)

            If IsNumeric(cond_section.Operand2) Then
                tmp_value = Single.Parse(cond_section.Operand2)
                m_ranges.Item(cond_section.MinorOperator + tmp_value.ToString("0.###")) = block.BlockColor
            Else
                m_ranges.Item(cond_section.MinorOperator + cond_section.Operand2.Replace("""", "")) = block.BlockColor
            End If

            str_exp = cond_section.Operand1
        Next block

        ' Replace the parameter IDs with their display names
        Me.cboParameters.Items.Clear()
        ' Parameter IDs in the expression are replaced by display names, and the same names fill
        ' the parameter combo.
        For Each param In m_clonedNode.Parameters
            str_exp = KNCondition.ReplaceParameterID(str_exp, param.ID, param.FormatParameter())
            cboParameters.Items.Add(param.FormatParameter())
        Next param

        ' One pair of outer brackets is removed only when they enclose the whole expression.
        ' "(a>1)" becomes "a>1", but "(a)+(b)" is left as it is.
        If str_exp.IndexOf("(") = 0 And str_exp.LastIndexOf(")") = str_exp.Length - 1 AndAlso OuterParensEnclose(str_exp) Then
            str_exp = str_exp.Substring(1, str_exp.Length - 2)
        End If
        Me.txtExpression.Text = str_exp
    End Sub

    ''' <summary>
    ''' Reports whether the first "(" matches the last ")" by tracking bracket depth. Depth
    ''' returning to zero before the final character means the outer pair closes early. For
    ''' "(a)+(b)" depth reaches 0 at the third character, so the result is False; for "((a)+(b))" it
    ''' reaches 0 only at the end, so the result is True.
    ''' </summary>
    Private Function OuterParensEnclose(ByVal s As String) As Boolean
        Dim depth As Integer = 0
        For i As Integer = 0 To s.Length - 1
            If s.Chars(i) = "("c Then
                depth += 1
            ElseIf s.Chars(i) = ")"c Then
                depth -= 1
                If depth = 0 AndAlso i < s.Length - 1 Then Return False
            End If
        Next
        Return True
    End Function

    Private Sub lblRationale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_rationaleLabel.Click
        ShowRationale()
    End Sub

    ''' <summary>
    ''' Loads each tab's data only when that tab is selected. Reselecting a tab reloads it, while
    ''' cached history and revisions are reused.
    ''' </summary>
    Private Sub tabProperties_SelectedTabChanged(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.TabStripTabChangedEventArgs) Handles tabProperties.SelectedTabChanged
        Select Case e.NewTab.Name
            Case "tabHistory"
                LoadHistory()
            Case "tabLinkHistory"
                LoadLinkHistory()
            Case "tabDisplay"
                LoadDisplayTab()
        End Select
    End Sub

    ''' <summary>
    ''' Each edit in the property grid is pushed straight to the design map node, without waiting
    ''' for Accept.
    ''' </summary>
    Private Sub propDisplay_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles propDisplay.PropertyValueChanged
        Me.m_designMapNode.DisplayProperty = CType(propDisplay.SelectedObject, KNNodeDisplayProperty)
    End Sub

    ''' <summary>
    ''' The exception handler delegate is kept so that exactly this delegate can be removed from the
    ''' shared application event when the page is disposed.
    ''' </summary>
    Private m_threadExceptionHandler As System.Threading.ThreadExceptionEventHandler

    Private Sub KNNodePropertyPage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starting with no node puts every section of the page into its empty state before
        ' localization runs.
        DesignMapNode = Nothing
        LocalizedResourceManager.LocalizeControls(Me.Controls)

        mnuParameter.MenuItems.Add(GetLocalizedString("RemoveMenuItem"), _
            New System.EventHandler(AddressOf RemoveParameter))
        mnuParameter.MenuItems.Add(GetLocalizedString("ShowImpactMenuItem"), _
            New System.EventHandler(AddressOf ShowParameterImpact))
        mnuParameter.MenuItems.Add(GetLocalizedString("ResetImpactMenuItem"), _
            New System.EventHandler(AddressOf ResetParameterImpact))

        mnuCondition.MenuItems.Add(GetLocalizedString("RemoveMenuItem"), _
            New System.EventHandler(AddressOf RemoveCondition))

        'Localize Explorer Bar
        Me.groupContent.Text = GetLocalizedString("ContentExplorerBarItem")
        Me.groupCondition.Text = GetLocalizedString("ConditionsExplorerBarItem")
        Me.groupCustParams.Text = GetLocalizedString("CustomParametersExplorerBarItem")
        Me.groupParameters.Text = GetLocalizedString("ParametersExplorerBarItem")

        'Localize Tab
        Me.tabCurrent.Text = GetLocalizedString("CurrentTabItem")
        Me.tabHistory.Text = GetLocalizedString("HistoryTabItem")
        Me.tabLinkHistory.Text = GetLocalizedString("LinkHistoryTabItem")
        Me.tabDisplay.Text = GetLocalizedString("AppearanceTabItem")

        'Handler for application exception
        m_threadExceptionHandler = AddressOf New CustomExceptionHandler().OnThreadException
        ' Application.ThreadException is shared across the application, so the handler is removed
        ' on dispose; otherwise it would keep receiving exceptions after the page is gone.
        AddHandler Application.ThreadException, m_threadExceptionHandler

    End Sub

    Private Sub KNNodePropertyPage_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        If Not m_threadExceptionHandler Is Nothing Then
            RemoveHandler Application.ThreadException, m_threadExceptionHandler
            m_threadExceptionHandler = Nothing
        End If
    End Sub

    ''' <summary>
    ''' After the user confirms, the legacy link is broken and the page is reloaded. The Finally
    ''' block also runs when the Catch returns, so the page is reset even when breaking the link
    ''' throws.
    ''' </summary>
    Private Sub btnBreakDocument_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_breakLinkButton.Click
        If KNMsgBox("BreakLinkWarning", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim tmp_node As KNDesignMapNode

            Try
                m_designMapNode.BreakLinkToLegacyObject()
            Catch exc As Exception
                ' We should try to handle this better than letting this
                '   method vanish without ever finishing
                Return
            Finally
                ' Causes property page to come back from locking by forcing
                '   a relock on the current node.
                tmp_node = m_designMapNode
                ' Setting the node to Nothing and then back makes the DesignMapNode setter fully
                ' reload the page rather than treat it as an unchanged assignment.
                Me.DesignMapNode = Nothing
                Me.DesignMapNode = tmp_node
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A font chosen on the toolbar is applied to the current selection in the content box.
    ''' </summary>
    Private Sub KnRichTextControl1_FontChange(ByVal f As Font) Handles KnRichTextControl1.FontChange
        Me.txtContent.SelectionFont = f
    End Sub

    ''' <summary>
    ''' Each step scales the zoom by 10 percent: 1.0 zoomed in becomes 1.1, then 1.21, and zooming
    ''' out divides by the same factor.
    ''' </summary>
    Private Sub KnRichTextControl1_Zoom(ByVal inOut As Boolean) Handles KnRichTextControl1.Zoom
        If inOut Then
            txtContent.ZoomFactor = txtContent.ZoomFactor * 1.1
        Else
            txtContent.ZoomFactor = txtContent.ZoomFactor / 1.1
        End If
    End Sub

    ''' <summary>
    ''' Keeps the toolbar's font display in step with the font at the cursor, the reverse of the
    ''' FontChange handler.
    ''' </summary>
    Private Sub txtContent_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtContent.SelectionChanged
        KnRichTextControl1.SelectionFont = txtContent.SelectionFont
    End Sub
End Class
