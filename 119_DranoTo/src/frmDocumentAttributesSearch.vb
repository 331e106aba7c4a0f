''' <summary>
''' Lets the user pick a project, enter attribute conditions in a grid, run a document search and
''' open the documents it finds. The grid is bound to m_SearchCriteria in SetConditionTableStyle,
''' which the constructor calls. cmdSearch_Click copies the project and check box settings into that
''' same object, calls Search and fills lvwContents with one row per document. Each row keeps its
''' KNDocument in Tag. On double-click the form may offer the latest version or a check-out, raises
''' OpenDocument or OpenDesignmap for the host to handle, and then hides itself. The caller must
''' invoke KNInilialize to fill cboAttributes, since nothing on this form calls it.
''' </summary>
Public Class frmDocumentAttributesSearch

    Private m_projects As Collection
    Private m_currentProject As KNProject
    Private m_treeRoot As TreeNode
    Public Event OpenDocument(ByVal in_Document As KNDocument)
    Public Event OpenDesignmap(ByVal in_designmap As KNDesignMap)
    ''' <summary>
    ''' One instance serves both the grid binding and the search, so conditions typed into the grid
    ''' stay in place from one search to the next.
    ''' </summary>
    Private m_SearchCriteria As New KNDocumentSearchCriteria

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Must run after InitializeComponent, because it configures grdCondition and binds it to
        ' m_SearchCriteria.
        SetConditionTableStyle()

        cmdExit.Text = GetLocalizedString("strDone")
        cmdSearch.Text = GetLocalizedString("SearchButton")
        tabSetting.Text = GetLocalizedString("strSetting")
        lblProjectName.Text = GetLocalizedString("strProject")
        chkIncludeSubProjects.Text = GetLocalizedString("IncludeSubProjectCheckBox")
        GroupBox2.Text = GetLocalizedString("strAttributes")
        cmdClear.Text = GetLocalizedString("ClearButton")
        cmdDel.Text = GetLocalizedString("DeleteButton")
        cmdOr.Text = GetLocalizedString("strOr")
        cmdAnd.Text = GetLocalizedString("strAnd")
        cboAttributes.Text = GetLocalizedString("strAttributeTypeName")
        chkMatchCase.Text = GetLocalizedString("strCaseSensitive")
        Label4.Text = GetLocalizedString("strTo")
        Label3.Text = GetLocalizedString("strFrom")
        Label1.Text = GetLocalizedString("strCreateTime")
        Label2.Text = GetLocalizedString("strEditor")
        tabResult.Text = GetLocalizedString("strResult")
        ColumnName.Text = GetLocalizedString("strName")
        ColumnEditor.Text = GetLocalizedString("strEditor")
        ColumnLocalVersion.Text = GetLocalizedString("strLocalVersion")
        ColumnServerVersion.Text = GetLocalizedString("strServerVersion")
        ColumnMachine.Text = GetLocalizedString("Local Machine")
        ColumnCreateTime.Text = GetLocalizedString("strCreateTime")
        Me.Text = GetLocalizedString("strDocumentSearch")
    End Sub

    ''' <summary>
    ''' The setter also refreshes txtProject. When the value is Nothing the box shows "\", but
    ''' Nothing is still what the search receives as its project.
    ''' </summary>
    Property Project() As KNProject

        Get
            Return m_currentProject
        End Get

        Set(ByVal Value As KNProject)
            m_currentProject = Value

            If (m_currentProject Is Nothing) Then
                txtProject.Text = "\"
            Else
                txtProject.Text = m_currentProject.DisplayName
            End If
        End Set
    End Property
 
    ''' <summary>
    ''' Clears the list before adding items, so calling this again does not duplicate the attribute
    ''' types.
    ''' </summary>
    Public Sub KNInilialize()
        Dim l_attrType As KNDocumentAttributeType
        cboAttributes.Items.Clear()
        For Each l_attrType In g_client().getDocumentAttributeTypes
            cboAttributes.Items.Add(l_attrType)
        Next
    End Sub

    Private Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click

        ' l_criteria refers to the same object as m_SearchCriteria, so the values set here are the
        ' ones Search reads along with the grid's conditions.
        Dim l_criteria = m_SearchCriteria
        l_criteria.Project = m_currentProject
        l_criteria.CaseSensitive = chkMatchCase.Checked
        l_criteria.IncludeSubProjects = chkIncludeSubProjects.Checked

        Dim l_KNObjColl As ArrayList = m_SearchCriteria.Search()

        ' Widths are set for columns 1 to 4 only, so the list must have at least five columns.
        ' Column 0 keeps its designer width.
        lvwContents.Columns(1).Width = 60
        lvwContents.Columns(2).Width = 75
        lvwContents.Columns(3).Width = 85
        lvwContents.Columns(4).Width = 90
        lvwContents.HeaderStyle = ColumnHeaderStyle.Clickable

        Dim l_doc As KNDocument
        lvwContents.Items.Clear()
        ' Each element of the result is converted to KNDocument. The subitems follow the order
        ' name, original path, editor, check-out machine and create time.
        For Each l_doc In l_KNObjColl
            With lvwContents.Items.Add(l_doc.DisplayName)
                .SubItems.Add(l_doc.OriginalPath)
                .SubItems.Add(l_doc.Editor)
                .SubItems.Add(l_doc.CheckOutMachine)
                .SubItems.Add(FormatTime(l_doc.CreateTime))
                ' Storing the document in Tag lets the double-click handler get it back directly
                ' instead of looking it up by name.
                .Tag = l_doc
            End With
        Next

        ' Index 1 is the result tab, so the user sees the matches as soon as the search ends.
        TabControl1.SelectedIndex = 1
    End Sub
    ''' <summary>
    ''' in_time holds seconds since 1970 as text. "0" or an empty string gives the not-available
    ''' text. Otherwise seconds times 10,000,000 gives ticks of 100 ns, so "86400" becomes one day
    ''' after the epoch and is then converted to local time.
    ''' </summary>
    Private Function FormatTime(ByRef in_time As String) As String

        If in_time = "0" Or in_time = "" Then
            FormatTime = GetLocalizedString("strNotAvailable")
        Else
            Dim dist As New KNTime
            FormatTime = KNTime.GetLocalTime(CDate("1/1/1970 00:00:00").Add(New System.TimeSpan(in_time * 10000000)))
        End If
    End Function

    Private Sub lvwContents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwContents.Click
    End Sub

    Private Sub lvwContents_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwContents.DoubleClick

        If lvwContents.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        Dim l_name As String
        Dim l_i As Integer

        ' The list is disabled and the wait cursor is shown while documents open. Both are
        ' restored on the early exit and at the end.
        lvwContents.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        For l_i = 0 To lvwContents.SelectedItems.Count - 1
            l_name = lvwContents.SelectedItems(l_i).SubItems(0).Text
            ' The document is taken from the row's Tag. If no document is found, the loop stops
            ' and the remaining selections are not opened.
            Dim l_doc As KNDocument = lvwContents.SelectedItems(l_i).Tag
            If l_doc Is Nothing Then
                KNMsgBox("NothingSelected")
                Me.Cursor = Cursors.Arrow
                lvwContents.Enabled = True
                Exit Sub
            End If

            ' If the user declines the newer version, the local and server revisions stay
            ' different, so the check-out prompt below is skipped.
            If l_doc.HasNewerVersion Then
                If KNMsgBox("AskForGetLatestVersion", MsgBoxStyle.YesNo) = vbYes Then
                    l_doc.GetLatestVersion(True)
                End If
            End If

            ' l_open_read_only is always True here, so the branch depends only on the editor. An
            ' empty editor offers a check-out, another user's name shows a read-only notice, and
            ' the current user gets no prompt.
            If l_doc.GetLocalRevision() = l_doc.GetServerRevision() Then
                Dim l_editor As String
                Dim l_open_read_only As Boolean = True

                l_editor = l_doc.Editor
                If l_editor = "" And l_open_read_only Then
                    If KNMsgBox("PromptCheckOut", MsgBoxStyle.YesNo, l_doc.Name) = vbYes Then
                        l_doc.CheckOut()
                    End If
                ElseIf l_editor <> g_currentUser.Name And l_open_read_only Then
                    KNMsgBox("OpenReadOnly", l_editor)
                End If
            End If
            ' Design maps are loaded into a new KNDesignMap from the same row's Tag before the
            ' event is raised. Other documents are passed on as they are.
            If Not l_doc.IsDesignMap Then
                RaiseEvent OpenDocument(l_doc)
            Else
                Dim l_SelectDoc As KNDocument
                l_SelectDoc = lvwContents.SelectedItems(l_i).Tag
                Dim l_designmap As New KNDesignMap
                l_designmap.Load(l_SelectDoc)
                RaiseEvent OpenDesignmap(l_designmap)
            End If
        Next

        Me.Cursor = Cursors.Arrow
        lvwContents.Enabled = True
        ' The form is hidden rather than closed, so its criteria and results remain for the next
        ' time it is shown.
        Me.Visible = False

    End Sub


    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Assigning through the Project property keeps txtProject in step. Clicking the text box below
    ''' does the same thing.
    ''' </summary>
    Private Sub cmdProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProject.Click
        Dim l_KNDialogue As New KNDialogue
        Project = l_KNDialogue.GetProject(False)
    End Sub

    Private Sub txtProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProject.Click
        Dim l_KNDialogue As New KNDialogue
        Project = l_KNDialogue.GetProject(False)
    End Sub

    ''' <summary>
    ''' Builds the grid's column layout. The grid uses a table style only when its MappingName
    ''' matches the bound source's list name, so "KNDocumentSearchCriteria" must stay in step with
    ''' the object bound at the end. Each column's MappingName must match a field of the condition
    ''' rows.
    ''' </summary>
    Private Sub SetConditionTableStyle()
        Dim l_TableStyle As New DataGridTableStyle
        Dim l_ColumnStyle As DataGridComboBoxColumn
        Dim l_ColumnTextBox As DataGridTextBoxColumn

        Dim l_listItems As ComboBox.ObjectCollection

        ' Removes any earlier styles so that only this one can match the source.
        grdCondition.TableStyles.Clear()
        l_TableStyle.MappingName = "KNDocumentSearchCriteria"

        'Build Linker column
        l_ColumnStyle = New DataGridComboBoxColumn
        l_ColumnStyle.MappingName = "Linker"
        l_ColumnStyle.HeaderText = GetLocalizedString("strLinker")
        l_listItems = l_ColumnStyle.ColumnComboBox.Items
        l_listItems.Clear()
        ' These two values are the only choices the Linker cell offers for joining a condition to
        ' the one before it.
        l_listItems.Add("And")
        l_listItems.Add("Or")
        l_ColumnStyle.Width = 50
        l_TableStyle.GridColumnStyles.Add(l_ColumnStyle)

        l_ColumnStyle = New DataGridComboBoxColumn

        l_ColumnStyle.MappingName = "AttributeName"
        l_ColumnStyle.HeaderText = GetLocalizedString("strTypeName")
        l_ColumnStyle.Width = 150
        l_listItems = l_ColumnStyle.ColumnComboBox.Items
        l_listItems.Clear()

        Dim l_type As KNDocumentAttributeType
        ' Attribute names come from KNSystem, and each name becomes one choice in the
        ' AttributeName cell.
        For Each l_type In KNSystem.GetDocumentAttributeTypes()
            l_listItems.Add(l_type.Name)
        Next
        l_listItems = Nothing
        l_TableStyle.GridColumnStyles.Add(l_ColumnStyle)

        'Build Operator column
        l_ColumnStyle = New DataGridComboBoxColumn
        l_ColumnStyle.MappingName = "Operator"
        l_ColumnStyle.HeaderText = GetLocalizedString("strOperator")
        l_ColumnStyle.Width = 90
        l_listItems = l_ColumnStyle.ColumnComboBox.Items
        l_listItems.Clear()
        ' These four strings are the operator choices offered in each condition row.
        l_listItems.Add("Is")
        l_listItems.Add("Contains")
        l_listItems.Add("Not Is")
        l_listItems.Add("Not Contains")
        l_TableStyle.GridColumnStyles.Add(l_ColumnStyle)

        'Build Value column
        l_ColumnTextBox = New DataGridTextBoxColumn
        l_ColumnTextBox.MappingName = "Value"
        l_ColumnTextBox.HeaderText = GetLocalizedString("headerValue")
        l_ColumnTextBox.Width = 150
        l_TableStyle.GridColumnStyles.Add(l_ColumnTextBox)

        l_TableStyle.RowHeadersVisible = False
        l_TableStyle.PreferredColumnWidth = 15
        grdCondition.TableStyles.Add(l_TableStyle)

        ' The data source is set last, after the table style is registered, so the grid uses this
        ' layout for m_SearchCriteria.
        grdCondition.DataSource = m_SearchCriteria

    End Sub

End Class
