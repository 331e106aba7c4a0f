' Loads one design-map node into this property page and decides what the user may edit on it.
' Assigning DesignMapNode is the entry point. It offers to save pending edits, clones the node's
' KNNode (using the referenced revision when out of date), and then fills the labels, parameter
' grids, condition sections and content box from that clone. All edits act on the clone,
' m_clonedNode, which CurrentEditable exposes. AllowEdit, SetOutOfDate and the per-cell
' CheckEnable callbacks set edit permission in layers, and parameter changes return through
' AfterParameterChange, which marks the page dirty and rebuilds the condition sections.
#Region "Imports"

Imports DevComponents.DotNetBar
Imports DevComponents.Editors
Imports VB = Microsoft.VisualBasic



#End Region

Partial Public Class KNNodePropertyPage
    Inherits System.Windows.Forms.UserControl

#Region "Declarations"

    'Properties
    Public Property OutOfDate() As Boolean
        Get
            Return m_outOfDate
        End Get
        Set(ByVal in_value As Boolean)
            ' Setting True disables the editors at once through SetOutOfDate; setting False
            ' re-enables nothing by itself, and the controls stay locked until AllowEdit or
            ' EnableAll runs on the next load.
            m_outOfDate = in_value
            If m_outOfDate Then
                SetOutOfDate()
            End If
        End Set
    End Property

    Public Property TestMode() As Boolean
        Get
            Return m_testMode
        End Get
        Set(ByVal in_value As Boolean)
            ' Only stores the flag; it takes effect the next time AllowEdit or the cell enable
            ' callbacks read m_testMode.
            m_testMode = in_value
        End Set
    End Property

    Public Property ReadOnlyMode() As Boolean
        Get
            Return m_readOnly
        End Get
        Set(ByVal in_value As Boolean)
            ' Unlike TestMode, changing read-only mode reapplies the edit rules immediately
            ' through AllowEdit.
            m_readOnly = in_value
            AllowEdit()
        End Set
    End Property

    Public Property DesignMapReadOnly() As Boolean
        Get
            Return m_dmxReadOnly
        End Get
        Set(ByVal in_value As Boolean)
            ' Stored only; AllowEdit reads it solely to decide whether the auto-update check box
            ' may be enabled.
            m_dmxReadOnly = in_value
        End Set
    End Property

    Public Property Dirty() As Boolean
        Get
            Return m_dirty
        End Get
        Set(ByVal in_value As Boolean)
            ' A read-only page never reports pending edits: whatever value is passed, the flag is
            ' forced False and both accept and discard stay disabled.
            If Not m_readOnly Then
                m_dirty = in_value
                m_acceptButton.Enabled = in_value
                m_discardButton.Enabled = in_value
            Else
                m_dirty = False
                m_acceptButton.Enabled = False
                m_discardButton.Enabled = False
            End If
        End Set
    End Property

    Public Property DesignMapNode() As KNDesignMapNode
        Get
            Return m_designMapNode
        End Get
        Set(ByVal value As KNDesignMapNode)
            ' Re-entry guard: while a node is being loaded, any nested assignment triggered by the
            ' setup steps below is ignored.
            If m_updating Then Exit Property
            ' Reassigning the same node is a no-op while the clone still matches the node's latest
            ' revision and node type, so unsaved edits survive a reselect; a new revision or a
            ' changed type forces a full reload.
            If m_designMapNode Is value AndAlso m_clonedNode IsNot Nothing AndAlso value IsNot Nothing AndAlso m_clonedNode.LatestRevision = value.KNNode.LatestRevision AndAlso m_clonedNode.NodeType.ID = value.KNNode.NodeType.ID Then Exit Property
            m_updating = True
            Try
                ' Passing False for Nothing hides the name box and buttons and collapses every
                ' group before the fields are cleared below.
                EnableAll(Not value Is Nothing)
                If Not m_designMapNode Is value Then
                    'Ask the user if they want to save current edits only if only a single node is selected
                    'and is not the same as the one currently selected
                    If Not m_designMapNode Is Nothing AndAlso m_dirty And m_readOnly = False Then
                        ' Yes commits the edits into the previous node through UpdateNode before
                        ' the field is overwritten; No drops them, because the clone holding them
                        ' is replaced below.
                        If KNMsgBox("ModifiedWarning", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            UpdateNode()
                        End If
                    End If
                    'avoid going off dirty if node is being reselected but is readonly
                    m_readOnly = False
                End If
                m_designMapNode = value
                ' Cleared so that no revision list from the previous node is carried over to the
                ' new one.
                m_revisions = Nothing
                If Not value Is Nothing Then
                    ' The page edits a clone, so the design map node's own KNNode keeps its values
                    ' until the edits are committed.
                    m_clonedNode = m_designMapNode.KNNode.Clone
                    If Not m_designMapNode Is Nothing Then
                        If m_designMapNode.IsOutOfDate Then
                            'clonedNode must refer to the same revision as designMapNode
                            Dim revision As KNNode = m_clonedNode.GetRevision(m_designMapNode.Revision)
                            If Not revision Is Nothing Then
                                m_clonedNode = revision
                            End If
                        End If
                        chkAutoUpdate.Checked = m_designMapNode.AutoUpdate

                        ' Runs before the condition setup because it installs the grid table
                        ' styles and data sources that the later steps and the resize calls rely
                        ' on.
                        SetupProperties()
                        'set up the conditions for displaying
                        Dim kncond As New KNCondition
                        ' The condition text is parsed against the clone's parameters;
                        ' AfterParameterChange later rebuilds its sections from m_sections.
                        kncond.SetupCondition(m_clonedNode.Condition, m_clonedNode.Parameters)
                        m_sections = kncond.ConditionSections

                        'set datasource and set up table style
                        SetConditionTableStyle()
                        ' Bindings are cleared before adding because binding the same Text
                        ' property twice throws in Windows Forms.
                        m_nameTextBox.DataBindings.Clear()
                        txtContent.DataBindings.Clear()
                        ' Two-way binding of the name box to the clone's ShortText;
                        ' txtName_TextChanged compares the two to detect an edit.
                        m_nameTextBox.DataBindings.Add("Text", m_clonedNode, "ShortText")

                        ' Rich text is used only when it differs from the display text and the
                        ' node type is not a component; otherwise plain display text is shown.
                        If Not (m_clonedNode.Rtf = m_clonedNode.DisplayText Or m_clonedNode.NodeType.IsComponent) Then
                            Try
                                ' Invalid RTF is ignored, and the box keeps whatever it held
                                ' before.
                                txtContent.Rtf = m_clonedNode.Rtf
                            Catch ex As Exception

                            End Try
                        Else
                            txtContent.Text = m_clonedNode.DisplayText
                        End If

                        ' Set after the content is loaded so that SetOutOfDate locks the freshly
                        ' filled controls; AllowEdit below applies the same lock again.
                        OutOfDate = value.IsOutOfDate
                        txtContent.Refresh()
                        'We need to make sure that the rich text node is resized properly
                        'need to change the font size incase its changed when the text is changed in the property grid.
                        ResizeContent()
                        ' Must follow the clone assignment, because AllowEdit reads m_clonedNode
                        ' for ownership and legacy-object checks.
                        AllowEdit()
                        SetupCollapse()

                    End If
                Else
                    ' With no node, every value label and text box is blanked so that nothing from
                    ' the previous node stays on screen.
                    chkAutoUpdate.Checked = False
                    m_clonedNode = Nothing
                    m_modifiedByValueLabel.Text = ""
                    m_modeTimeValueLabel.Text = ""
                    m_blockTypeValueLabel.Text = ""
                    txtContent.Text = ""
                    m_nameTextBox.Text = ""
                    m_revisionValueLable.Text = ""
                    SetupCollapse()
                End If

                RefreshConditionalParameters()
                RefreshConditionalColor()
                'Make sure the parameter tab is selected when changing a node
                Dim tabChanged As New TabStripTabChangedEventArgs(tabProperties.SelectedTab, tabProperties.SelectedTab, eEventSource.Code)
                tabProperties_SelectedTabChanged(tabProperties, tabChanged)
                ' Reset last, so any Dirty raised by the loading steps above, such as text-change
                ' events, is cleared.
                Dirty = False
            Catch ex As Exception
            Finally
                ' Reset in Finally, so a load that throws (the exception is swallowed) does not
                ' block every later assignment through the re-entry guard.
                m_updating = False
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns the edited clone, not the design map's node, or Nothing when no node is loaded.
    ''' </summary>
    Public ReadOnly Property CurrentEditable() As KNNode
        Get
            Return m_clonedNode
        End Get
    End Property

#End Region

#Region "Class methods"

    ''' <summary>
    ''' Builds the explorer bar and tabs from the node type. Groups appear only for primitive types,
    ''' and each grid is shown only when its group is both visible and expanded.
    ''' </summary>
    Private Sub SetupCollapse()
        If Not m_designMapNode Is Nothing Then
            ExplorerBarNodeProperty.Visible = m_clonedNode.NodeType.IsPrimitive
            If ExplorerBarNodeProperty.Visible Then
                Dim grp As ExplorerBarGroupItem = ExplorerBarNodeProperty.Groups("groupContent")
                grp.Visible = m_clonedNode.NodeType.UseText
                If m_clonedNode.NodeType.UseText Then
                    grp.Expanded = True
                    'This is required to fix rendering issues when the group is not visible.
                    txtContent.Enabled = False
                    txtContent.Enabled = True
                End If
                grp = ExplorerBarNodeProperty.Groups("groupParameters")
                ' For example, a node with two default parameters whose type cannot input
                ' parameters but parses text still shows the group; with zero default parameters
                ' it is hidden whatever the type.
                grp.Visible = m_clonedNode.DefaultParemeters.Count > 0 And (m_clonedNode.NodeType.CanInputParameter Or m_clonedNode.NodeType.ParseText)
                If m_clonedNode.NodeType.CanInputParameter Then
                    grp.Expanded = True
                End If
                grdParameter.Visible = grp.Expanded And grp.Visible
                grp = ExplorerBarNodeProperty.Groups("groupCustParams")
                grp.Visible = m_clonedNode.NodeType.CanInputParameter Or m_clonedNode.NodeType.ParseText
                If m_clonedNode.NodeType.CanInputParameter Then
                    grp.Expanded = True
                End If
                grdCustParameter.Visible = grp.Expanded And grp.Visible
                grp = ExplorerBarNodeProperty.Groups("groupCondition")
                grp.Visible = m_clonedNode.NodeType.AllowCondition
                m_conditionDataGrid.Visible = grp.Expanded And grp.Visible
                ' The condition label, parameter-name box and name label follow the condition
                ' grid's visibility.
                m_conditionLabel.Visible = m_conditionDataGrid.Visible
                m_conditionParamNameTextBox.Visible = m_conditionLabel.Visible
                m_conditionNameLabel.Visible = m_conditionLabel.Visible
            End If
            ' The display and link-history tabs are shown only for primitive node types.
            tabDisplay.Visible = m_clonedNode.NodeType.IsPrimitive
            tabLinkHistory.Visible = m_clonedNode.NodeType.IsPrimitive
        Else
            ' With no node, the grids and property grid are detached from their sources so they no
            ' longer hold the previous node's lists.
            grdParameter.DataSource = Nothing
            grdCustParameter.DataSource = Nothing
            m_conditionDataGrid.DataSource = Nothing
            propDisplay.SelectedObject = Nothing
            ExplorerBarNodeProperty.Visible = False
        End If
        ' Re-lays out the bar after the visibility and expansion changes above.
        ExplorerBarNodeProperty.RecalcLayout()
    End Sub

    ''' <summary>
    ''' Fills the labels, buttons and parameter grids from the clone and does nothing unless both
    ''' the clone and the design map node are set. SetTableStyle runs first because the code below
    ''' indexes TableStyles(0).GridColumnStyles(1), the value column it creates.
    ''' </summary>
    Private Sub SetupProperties()
        If Not m_clonedNode Is Nothing AndAlso Not m_designMapNode Is Nothing Then
            SetTableStyle()
            ToolTipProperty.SetToolTip(m_breakLinkButton, GetLocalizedString("ToolTipBreakLink"))

            With m_clonedNode

                If Not .User Is Nothing Then
                    m_modifiedByValueLabel.Text = .User.Name
                End If

                If Not .NodeType Is Nothing Then
                    m_blockTypeValueLabel.Text = .NodeType.DisplayName
                End If

                m_modeTimeValueLabel.Text = .TimeString
                ' The stored revision is shown divided by 100, so a CurrentRevision of 250
                ' displays as 2.5.
                m_revisionValueLable.Text = CType(.CurrentRevision, Double) / 100


                If Not .LegacyObject Is Nothing Then
                    m_btnOpenDoc.Visible = True
                    m_btnOpenDoc.Image = GetDocumentIcon(.LegacyObject)
                    ' The tooltip reports a missing document when the legacy object has no
                    ' document or the repository cannot find it by its ID.
                    If .LegacyObject.Document Is Nothing OrElse g_system.Repository.GetDocumentForLegacyObj(.LegacyObject.Document.ID) Is Nothing Then
                        ToolTipProperty.SetToolTip(m_btnOpenDoc, GetLocalizedString("str_DocumentMissing"))
                    Else
                        ToolTipProperty.SetToolTip(m_btnOpenDoc, String.Format(GetLocalizedString("OpenLinkedDocumentTT"), .LegacyObject.Document.Name))
                    End If
                    m_breakLinkButton.Visible = True
                Else
                    m_btnOpenDoc.Visible = False
                    m_btnOpenDoc.Image = Nothing
                    ToolTipProperty.SetToolTip(m_btnOpenDoc, "")
                    m_breakLinkButton.Visible = False
                End If

                If .Condition <> "" Then
                    Dim kncond As New KNCondition()
                    kncond.SetupCondition(.Condition, .Parameters)

                End If

                ' Column 1 is the NormalizedValue combo column; its drop-down is refilled with
                ' each custom parameter's formatted form.
                Dim colStyle As DataGridComboBoxColumn = grdCustParameter.TableStyles(0).GridColumnStyles(1)
                colStyle.ColumnComboBox.Items.Clear()
                For Each knPara As KNParameter In .CustomParemeters
                    colStyle.ColumnComboBox.Items.Add(knPara.FormatParameter)
                Next
                'representing a different looking parameter if we are in designmode.
                For Each para As KNParameter In .CustomParemeters
                    ' Marks every loaded parameter as existing before binding, so that loaded
                    ' parameters can be told apart from rows added later.
                    para.IsExistingPara = True
                Next
                grdCustParameter.DataSource = .CustomParemeters

                'Bug 1001463: ParametersSubLists represents a set of smaller parameter lists representing the same parameters.
                'When changing a parameter we only effect one list, so to ensure all subsequent lists are updated we must atacch the
                'now re-usable AfterParameterChanged' event to the DefaultParameters Changed event specifically.
                AddHandler .CustomParemeters.AfterChange, AddressOf AfterParameterChange

                colStyle = grdParameter.TableStyles(0).GridColumnStyles(1)
                colStyle.ColumnComboBox.Items.Clear()
                For Each knPara As KNParameter In .DefaultParemeters
                    colStyle.ColumnComboBox.Items.Add(knPara.FormatParameter)
                Next
                'representing a different looking parameter if we are in designmode.
                For Each para As KNParameter In .DefaultParemeters
                    ' Same marking for the default parameters before they are bound.
                    para.IsExistingPara = True
                Next
                grdParameter.DataSource = .DefaultParemeters
                AddHandler .DefaultParemeters.AfterChange, AddressOf AfterParameterChange
            End With

            ' The property grid edits the design map node's DisplayProperty directly, not the
            ' clone.
            propDisplay.SelectedObject = m_designMapNode.DisplayProperty

        End If
    End Sub

    ''' <summary>
    ''' Returns the linker's menu icon for the legacy object type, or the b_OutOfDate resource when
    ''' the linker gives none or the object has no document. It returns Nothing when no linker
    ''' matches or in_legObj is Nothing.
    ''' </summary>
    Private Function GetDocumentIcon(ByVal in_legObj As KNLegacyObject) As System.Drawing.Image
        Dim icon As Image = Nothing

        If in_legObj IsNot Nothing Then
            If in_legObj.Document IsNot Nothing Then
                If icon Is Nothing Then
                    Dim linker As ApplicationLinker = g_system.GetApplicationLinkers.GetApplicationLinker(in_legObj.LegacyObjectType)
                    If Not linker Is Nothing Then
                        icon = linker.GetIcon(in_legObj, "menu")
                        'Clear the icons in ApplicationLinker object 
                        linker.DestroyLinkerIcons()
                        If icon Is Nothing Then
                            icon = CType(LocalizedResourceManager.GetObject("b_OutOfDate"), Drawing.Image)
                        End If
                    End If
                End If
            Else
                icon = CType(LocalizedResourceManager.GetObject("b_OutOfDate"), Drawing.Image)
            End If
        End If

        Return icon
    End Function

    ''' <summary>
    ''' Builds two parallel table styles with the same Name, NormalizedValue and Unit columns. They
    ''' differ only in their enable callbacks: in the default grid, name and unit are always locked
    ''' and the value is decided per cell; in the custom grid, the name goes through CheckEnable and
    ''' the value and unit go through CheckValueEnable.
    ''' </summary>
    Private Sub SetTableStyle()
        Dim objParameterTableStyle As New DataGridTableStyle
        Dim objCustParameterTableStyle As New DataGridTableStyle
        Dim objColStyle As DataGridEnabledTextColumn
        Dim objComboStyle As DataGridComboBoxColumn
        Dim objEditBoxStyle As DataGridUnit

        grdParameter.TableStyles.Clear()
        grdCustParameter.TableStyles.Clear()
        ' Both styles share this mapping name; a DataGrid applies a table style only when its
        ' MappingName matches the bound list's name.
        objParameterTableStyle.MappingName = "KNParameters"
        objCustParameterTableStyle.MappingName = "KNParameters"

        'Default objects table style
        objColStyle = New DataGridEnabledTextColumn
        objColStyle.MappingName = "Name"
        objColStyle.HeaderText = GetLocalizedString("headerName")
        objColStyle.Width = 98
        AddHandler objColStyle.CheckEnableStatus, AddressOf CheckEnableForDefault
        objParameterTableStyle.GridColumnStyles.Add(objColStyle)

        'Not default objects table style
        objColStyle = New DataGridEnabledTextColumn
        objColStyle.MappingName = "Name"
        objColStyle.HeaderText = GetLocalizedString("headerName")
        objColStyle.Width = 98
        AddHandler objColStyle.CheckEnableStatus, AddressOf CheckEnable
        objCustParameterTableStyle.GridColumnStyles.Add(objColStyle)

        'Default objects value style
        objComboStyle = New DataGridComboBoxColumn(True)
        objComboStyle.MappingName = "NormalizedValue"
        objComboStyle.HeaderText = GetLocalizedString("headerValue")
        objComboStyle.Width = 80
        AddHandler objComboStyle.CheckEnableStatus, AddressOf CheckEnableValueForDefault
        objParameterTableStyle.GridColumnStyles.Add(objComboStyle)

        'Not default objects value style
        objComboStyle = New DataGridComboBoxColumn(True)
        objComboStyle.MappingName = "NormalizedValue"
        objComboStyle.HeaderText = GetLocalizedString("headerValue")
        objComboStyle.Width = 80
        AddHandler objComboStyle.CheckEnableStatus, AddressOf CheckValueEnable
        objCustParameterTableStyle.GridColumnStyles.Add(objComboStyle)

        'Default objects unit style
        objEditBoxStyle = New DataGridUnit
        objEditBoxStyle.MappingName = "Unit"
        objEditBoxStyle.HeaderText = GetLocalizedString("headerUnit")
        objEditBoxStyle.Width = 96
        AddHandler objEditBoxStyle.CheckEnableStatus, AddressOf CheckEnableUnitForDefault
        objParameterTableStyle.GridColumnStyles.Add(objEditBoxStyle)

        'Not default objects unit style
        objEditBoxStyle = New DataGridUnit
        objEditBoxStyle.MappingName = "Unit"
        objEditBoxStyle.HeaderText = GetLocalizedString("headerUnit")
        objEditBoxStyle.Width = 96
        AddHandler objEditBoxStyle.CheckEnableStatus, AddressOf CheckValueEnable
        objCustParameterTableStyle.GridColumnStyles.Add(objEditBoxStyle)

        objParameterTableStyle.RowHeadersVisible = False
        objCustParameterTableStyle.RowHeadersVisible = False
        grdParameter.TableStyles.Add(objParameterTableStyle)
        grdCustParameter.TableStyles.Add(objCustParameterTableStyle)
        ' Sizes each grid to its parameter count; AfterParameterChange repeats this after every
        ' change.
        ResizeGrid(grdParameter, m_clonedNode.DefaultParemeters.Count, 3)
        ResizeGrid(grdCustParameter, m_clonedNode.CustomParemeters.Count, 3)

    End Sub

    ''' <summary>
    ''' Decides which editors are enabled from the node, read-only mode, test mode and ownership,
    ''' and reapplies the out-of-date lock at the end. Calling it again recomputes every control it
    ''' touches.
    ''' </summary>
    Private Sub AllowEdit()
        chkAutoUpdate.Enabled = False
        If Not m_designMapNode Is Nothing AndAlso Not m_designMapNode.DesignMap Is Nothing Then
            ' Auto-update is offered only for a node owned by another map or linked to a legacy
            ' object, outside design-map read-only and test mode, on a map that CanApprove.
            If (m_designMapNode.KNNode.OwnerID <> m_designMapNode.DesignMap.ID Or Not m_designMapNode.LegacyObject Is Nothing) And Not m_dmxReadOnly And Not m_testMode And m_designMapNode.DesignMap.CanApprove() Then
                chkAutoUpdate.Enabled = True
            End If
        End If

        If m_designMapNode Is Nothing Or m_readOnly Then
            m_nameTextBox.ReadOnly = True
            m_nameTextBox.BackColor = Color.LightGray
            txtContent.ReadOnly = True
            txtContent.BackColor = Color.LightGray
            m_breakLinkButton.Enabled = False
            lblChangeConditionalColor.Enabled = False
            lblNewConditionColor.Enabled = False
            lblRemoveConditionalColor.Enabled = False
            lblInsertParameter.Enabled = False
            txtExpression.Enabled = False
            m_conditionParamNameTextBox.Enabled = False
            m_conditionDataGrid.Enabled = False
            cboParameters.Enabled = False
            txtExpression.BackColor = Color.LightGray
        Else
            ' Editing is opened in test mode or when this design map owns the clone; otherwise the
            ' else branch locks everything.
            If m_testMode Or m_clonedNode.OwnerID = m_designMapNode.DesignMap.ID Then
                'allow editing name if not in test mode and user is the owner
                m_nameTextBox.Enabled = True
                If Not m_testMode Then
                    m_nameTextBox.ReadOnly = False
                    m_nameTextBox.BackColor = Color.White
                Else
                    m_nameTextBox.ReadOnly = True
                    m_nameTextBox.BackColor = Color.LightGray
                End If
                ' In this branch m_readOnly is already False, so the content box is always left
                ' editable.
                txtContent.ReadOnly = m_readOnly
                txtContent.BackColor = Color.White
                ' Breaking a link needs a legacy object and is never offered in test mode.
                m_breakLinkButton.Enabled = Not m_testMode And Not m_readOnly And Not m_clonedNode.LegacyObject Is Nothing
                txtContent.Enabled = True
                cboParameters.Enabled = True
                txtExpression.Enabled = True
                txtExpression.BackColor = Color.White
                lblNewConditionColor.Enabled = True
                lblInsertParameter.Enabled = True
                m_conditionParamNameTextBox.Enabled = True
                m_conditionDataGrid.Enabled = True
            Else
                'not test and the user is not the owner
                m_nameTextBox.ReadOnly = True
                m_nameTextBox.BackColor = Color.LightGray
                txtContent.ReadOnly = True
                txtContent.BackColor = Color.LightGray
                m_breakLinkButton.Enabled = False
                lblChangeConditionalColor.Enabled = False
                lblNewConditionColor.Enabled = False
                lblRemoveConditionalColor.Enabled = False
                lblInsertParameter.Enabled = False
                txtExpression.Enabled = False
                txtExpression.BackColor = Color.LightGray
                cboParameters.Enabled = False
                m_conditionParamNameTextBox.Enabled = False
                m_conditionDataGrid.Enabled = False
                cboParameters.Enabled = False
            End If
        End If
        ' In test mode, opening a linked document is blocked unless it is a test document; in
        ' every other case the button is enabled.
        If m_testMode AndAlso Not m_clonedNode Is Nothing AndAlso Not m_clonedNode.LegacyObject Is Nothing AndAlso Not m_clonedNode.LegacyObject.Document Is Nothing AndAlso Not m_clonedNode.LegacyObject.Document.IsTestDocument Then
            m_btnOpenDoc.Enabled = False
        Else
            m_btnOpenDoc.Enabled = True
        End If
        ' Applied last, so the enabling above never leaves an out-of-date node editable.
        If m_outOfDate Then SetOutOfDate()
    End Sub

    Private Sub CheckEnableForDefault(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        ' The default grid's name column is never editable.
        e.Enable = False
    End Sub

    Private Sub CheckEnableUnitForDefault(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        ' The default grid's unit column is never editable.
        e.Enable = False
    End Sub

    ''' <summary>
    ''' Per-cell check for the default grid's value column, tried in order: component types lock
    ''' every row; CAD types lock every row from index 1, so only row 0 stays open; rows past the
    ''' parameter count lock; read-only parameters lock as NotOwner; otherwise the design map node
    ''' decides. Any exception disables the cell, and with no clone e.Enable is left unchanged.
    ''' </summary>
    Private Sub CheckEnableValueForDefault(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        If Not m_clonedNode Is Nothing Then
            If m_readOnly Then
                e.Enable = False
            Else
                Try
                    If m_clonedNode.NodeType.IsComponent Then  ' Bug fix 5966 When the node is a component, none of the parameters can be edited
                        e.Enable = False
                    ElseIf m_clonedNode.NodeType.IsCAD And e.RowNumber >= 1 Then 'When node is a cad, the second parameter should not be editable
                        e.Enable = False
                    ElseIf e.RowNumber > m_clonedNode.DefaultParemeters.Count - 1 Then  'Bug Fix 6037, When the number of rows is greater than the number of parameters, disabled all the cells. In some situation, e.RowNumber is bigger than parameters count
                        e.Enable = False
                    Else
                        Dim param As KNParameter = m_clonedNode.DefaultParemeters(e.RowNumber)
                        If Not param Is Nothing Then
                            If param.IsReadOnly Then
                                'bug fix 10769 If the parameter is readonly, disable the cell.
                                e.Enable = False
                                e.DisableReason = DataGridEnableEventArgs.Reason.NotOwner
                            Else
                                Dim reason As KNDesignMapNode.ReadOnlyReason
                                e.Enable = Not m_designMapNode.IsParameterReadOnly(param, reason)
                                ' Maps the design map's read-only reason onto the grid's reason;
                                ' any other reason leaves DisableReason unchanged.
                                Select Case reason
                                    Case KNDesignMapNode.ReadOnlyReason.CheckedOut
                                        e.DisableReason = DataGridEnableEventArgs.Reason.CheckedOut
                                    Case KNDesignMapNode.ReadOnlyReason.Imported
                                        e.DisableReason = DataGridEnableEventArgs.Reason.Imported
                                    Case KNDesignMapNode.ReadOnlyReason.NotOwner
                                        e.DisableReason = DataGridEnableEventArgs.Reason.NotOwner
                                    Case KNDesignMapNode.ReadOnlyReason.Transferred
                                        e.DisableReason = DataGridEnableEventArgs.Reason.Transferred
                                End Select
                            End If
                        End If
                    End If
                Catch ex As Exception
                    e.Enable = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Per-cell check for the custom grid's name column, and the base of CheckValueEnable.
    ''' Component types lock every row, and the design map node decides for existing rows.
    ''' </summary>
    Private Sub CheckEnable(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        If Not m_clonedNode Is Nothing Then
            If m_readOnly Then
                e.Enable = False
            Else
                Try
                    'bug fix 5966 In design mode, if the node is changed to a component, it should be readonly
                    If m_clonedNode.NodeType.IsComponent Then
                        e.Enable = False
                    ElseIf e.RowNumber > m_clonedNode.CustomParemeters.Count - 1 Then   'Bug fix 6037, e.RowNumber is bigger than parameters count
                        ' A row past the last parameter, such as the grid's new-row line, is
                        ' editable only when this map owns the node, so only the owner can add
                        ' custom parameters.
                        e.Enable = (m_designMapNode.DesignMap.ID = m_clonedNode.OwnerID)
                    Else
                        Dim param As KNParameter = m_clonedNode.CustomParemeters.Item(e.RowNumber)
                        If Not param Is Nothing Then
                            Dim reason As KNDesignMapNode.ReadOnlyReason
                            e.Enable = Not m_designMapNode.IsParameterReadOnly(param, reason)
                            Select Case reason
                                Case KNDesignMapNode.ReadOnlyReason.CheckedOut
                                    e.DisableReason = DataGridEnableEventArgs.Reason.CheckedOut
                                Case KNDesignMapNode.ReadOnlyReason.Imported
                                    e.DisableReason = DataGridEnableEventArgs.Reason.Imported
                                Case KNDesignMapNode.ReadOnlyReason.NotOwner
                                    e.DisableReason = DataGridEnableEventArgs.Reason.NotOwner
                                Case KNDesignMapNode.ReadOnlyReason.Transferred
                                    e.DisableReason = DataGridEnableEventArgs.Reason.Transferred
                            End Select
                        End If
                    End If
                Catch ex As Exception
                    e.Enable = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Value and unit cells of the custom grid pass only when CheckEnable allows the row and the
    ''' row's parameter already has a name. If the lookup throws, for example on a row past the end,
    ''' the cell is disabled.
    ''' </summary>
    Private Sub CheckValueEnable(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
        CheckEnable(sender, e)
        If e.Enable Then
            Try
                If Not m_clonedNode Is Nothing Then
                    Dim param As KNParameter = m_clonedNode.CustomParemeters.Item(e.RowNumber)
                    If Not param Is Nothing Then
                        e.Enable = (param.Name <> "")
                    End If
                End If
            Catch ex As Exception
                e.Enable = False
            End Try
        End If
    End Sub

    ' Enables/disables all
    Private Sub EnableAll(ByVal in_enable As Boolean)
        ' Enables or disables the main editors in one call, ignoring errors so that a missing
        ' group name cannot stop the rest. Disabling also hides the buttons and name box and
        ' collapses all four groups; enabling shows only the open-document button and name box
        ' again, and SetupProperties sets the break-link button.
        On Error Resume Next
        ' Always turned off here; AllowEdit turns it back on when its conditions hold.
        chkAutoUpdate.Enabled = False
        txtContent.Enabled = in_enable
        m_nameTextBox.Enabled = in_enable
        grdParameter.Enabled = in_enable
        grdCustParameter.Enabled = in_enable
        If Not in_enable Then
            m_btnOpenDoc.Visible = False
            m_breakLinkButton.Visible = False
            m_nameTextBox.Visible = False
            Dim grp As ExplorerBarGroupItem = ExplorerBarNodeProperty.Groups("groupContent")
            grp.Expanded = False
            grp = ExplorerBarNodeProperty.Groups("groupParameters")
            grp.Expanded = False
            grp = ExplorerBarNodeProperty.Groups("groupCustParams")
            grp.Expanded = False
            grp = ExplorerBarNodeProperty.Groups("groupCondition")
            grp.Expanded = False
        Else
            m_btnOpenDoc.Visible = True
            m_nameTextBox.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Locks every editor of an out-of-date node. It only disables, so the controls are re-enabled
    ''' by the next AllowEdit or EnableAll.
    ''' </summary>
    Private Sub SetOutOfDate()
        txtContent.Enabled = False
        m_nameTextBox.ReadOnly = True
        m_nameTextBox.BackColor = Color.LightGray
        grdParameter.Enabled = False
        grdCustParameter.Enabled = False
        m_breakLinkButton.Enabled = False
        m_conditionDataGrid.Enabled = False
        m_conditionParamNameTextBox.Enabled = False
        cboParameters.Enabled = False
        txtExpression.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs after any parameter list of the clone changes. The order matters: mark dirty, resize
    ''' both grids, merge duplicated sub-list parameters, and then rebuild the conditions from the
    ''' merged parameters so that renamed or changed parameters appear in them.
    ''' </summary>
    Private Sub AfterParameterChange(ByVal in_para As KNParameter)

        Dirty = True

        'changed in 12.5.0 when we updated the property grids.
        ResizeGrid(grdParameter, m_clonedNode.DefaultParemeters.Count, 3)
        ResizeGrid(grdCustParameter, m_clonedNode.CustomParemeters.Count, 3)

        'After more chnages we discoevered that we can have one parameter duplicated in multiples parameter sublists in the same KNNode.
        'knDBObj.mergeparameterSubList() repares the duplications.

        m_clonedNode.MergeparametersFromSubLists()

        'Now, a parameter change 1) may change the name of a parameter which is used in a Node condition and 2) can modify the value;

        Dim kncond As New KNCondition
        'at the reference revision of the NODE
        m_sections = UpdateConditions(m_clonedNode.Parameters)
        ' UpdateConditions returns a new collection, so the grid is rebound to it rather than just
        ' refreshed.
        m_conditionDataGrid.DataSource = m_sections
        RefreshConditionalParameters()
    End Sub

    ''' <summary>
    ''' Rebuilds the condition sections against params. Each operand that GetOperandCode recognises
    ''' as a reference, meaning its code differs from the operand text, has its first code character
    ''' dropped and is replaced by the parameter's current formatted form. It returns Nothing when
    ''' no sections are loaded, and the original sections are updated too.
    ''' </summary>
    Private Function UpdateConditions(ByRef params As KNParameters) As KNConditionSections
        If m_sections Is Nothing Then Return Nothing
        Dim sect As KNConditionSection
        Dim newSections As New KNConditionSections
        newSections.Parameters = params
        For Each sect In m_sections
            Dim newSect As New KNConditionSection
            Dim sectId As String

            ' The clone copies every other field of the section; only the two operands are
            ' assigned afterwards.
            newSect = sect.Clone()
            sectId = sect.GetOperandCode(sect.Operand1)

            If sectId <> sect.Operand1 Then
                sect.Operand1 = UpdateCondition(params, sectId.Substring(1))
            End If

            newSect.Operand1 = sect.Operand1

            sectId = sect.GetOperandCode(sect.Operand2)

            If sectId <> sect.Operand2 Then
                sect.Operand2 = UpdateCondition(params, sectId.Substring(1))
            End If

            newSect.Operand2 = sect.Operand2

            newSections.Add(newSect)
        Next
        Return newSections
    End Function

    ''' <summary>
    ''' Looks the ID up in params: a missing parameter yields the bare ID text, and a found one
    ''' yields its formatted form.
    ''' </summary>
    Private Function UpdateCondition(ByRef params As KNParameters, ByVal paramId As String) As String
        Dim param As KNParameter = params.Item(paramId)
        If param Is Nothing Then
            Return paramId
        Else
            Return param.FormatParameter
        End If
    End Function

    ''' <summary>
    ''' Removes the parameter at indexToRemove from the custom or default list chosen by
    ''' customParamSelected, both set before this handler runs. Condition operands that reference it
    ''' by formatted form are first turned back into its plain name, which must happen before
    ''' removal while the parameter is still available.
    ''' </summary>
    Private Sub RemoveParameter(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim param As KNParameter

        If customParamSelected Then
            param = m_clonedNode.CustomParemeters.Item(indexToRemove)
        Else
            param = m_clonedNode.DefaultParemeters.Item(indexToRemove)
        End If

        If Not param Is Nothing Then
            For Each sect As KNConditionSection In m_sections
                If sect.Operand1 = param.FormatParameter Then sect.Operand1 = param.Name
                If sect.Operand2 = param.FormatParameter Then sect.Operand2 = param.Name
            Next
            m_conditionDataGrid.Refresh()

            If customParamSelected Then
                m_clonedNode.CustomParemeters.RemoveAt(indexToRemove)
            Else
                m_clonedNode.DefaultParemeters.RemoveAt(indexToRemove)
            End If
            Dirty = True
        End If
    End Sub

    ''' <summary>
    ''' Marks the chosen parameter for impact analysis on the design map and raises
    ''' OnNodeImpactAnalysisChange with the design map's node, not the clone; the event is raised
    ''' even when no parameter is found.
    ''' </summary>
    Private Sub ShowParameterImpact(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not m_designMapNode Is Nothing Then
            Dim param As KNParameter

            If customParamSelected Then
                param = m_clonedNode.CustomParemeters.Item(indexToRemove)
            Else
                param = m_clonedNode.DefaultParemeters.Item(indexToRemove)
            End If

            If Not param Is Nothing Then
                m_designMapNode.DesignMap.AnalyseParameter = param
            End If
            RaiseEvent OnNodeImpactAnalysisChange(Me, m_designMapNode.KNNode)
        End If
    End Sub

    ''' <summary>
    ''' Clears the analysed parameter and raises the same event, so listeners drop the impact view.
    ''' </summary>
    Private Sub ResetParameterImpact(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not m_designMapNode Is Nothing Then
            m_designMapNode.DesignMap.AnalyseParameter = Nothing
            RaiseEvent OnNodeImpactAnalysisChange(Me, m_designMapNode.KNNode)
        End If
    End Sub

    ''' <summary>
    ''' Removes the section at indexToRemove. When the first of several is removed, the new first
    ''' section loses its joining operator; for example, with A, AND B and OR C, removing A leaves B
    ''' and OR C.
    ''' </summary>
    Private Sub RemoveCondition(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If indexToRemove = 0 AndAlso m_sections.Count > 1 Then
            m_sections(1).MajorOperator = ""
        End If

        m_sections.RemoveAt(indexToRemove)
        Dirty = True
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub txtName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_nameTextBox.TextChanged
        ' The page is marked dirty only when the typed text differs from the clone's ShortText, so
        ' text written by the data binding itself does not count as an edit.
        If Not m_clonedNode Is Nothing AndAlso CStr(m_clonedNode.ShortText) <> m_nameTextBox.Text Then Dirty = True
    End Sub

#End Region

End Class
