' A search panel that finds nodes in the loaded design map or its project, or filters the map's
' nodes by status, and lists the results in the trvResult tree. Setting DesignMap also sets
' Project, refreshes which controls are enabled and rebuilds the status menu. The Find button or
' Enter builds a KNSearchSetting, and DoSearch sends it to a routine chosen by scope. Each routine
' clears the tree and refills it with nodes whose Tag holds the found object. m_statusFilter and
' m_statusFilterContainsNone are filled by OnStatusSelect and read by SearchDesignMap and
' OnAdvancedSearch. Selecting a tree node raises ShowResult with those tags.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms

Public Class Search
#Region "Declarations"

#Region "Fields"
    Private m_project As KNProject 'Project to search
    Private m_designMap As KNDesignMap 'Design map to search
    ''' <summary>
    ''' Set through DesignMapOnly and read by the layout code in cboSearchScope_SelectedIndexChanged
    ''' to hide the scope controls.
    ''' </summary>
    Private m_searchDMOnly As Boolean = False

    ' the following is specific to status filtering
    ' when user clicks the lblStatus, show menu of all statuses in system
    Private m_mnuStatuses As New ContextMenuStrip
    ''' <summary>
    ''' Keys are status IDs and values are display names. The filter compares a node's Status string
    ''' against the keys, and an empty list means no status filtering.
    ''' </summary>
    Private m_statusFilter As New SortedList()
    ''' <summary>
    ''' True when a checked status reports IsNone. Nodes with a null or empty status pass the filter
    ''' only in that case.
    ''' </summary>
    Private m_statusFilterContainsNone As Boolean = False

    ' allow multiple selects of statuses if CTRL key is down during first selection
    Private m_statusMultiSelect As Boolean = False

    ''' <summary>
    ''' Resolved once when the form is constructed. It is the text of the first, untagged menu item
    ''' and the default text of txtStatusList.
    ''' </summary>
    Private m_statusMnuItemAllText As String = LocalizedResourceManager().GetLocalizedString("AllStatuses")
    Private m_statusMnuItemTooltip As String = LocalizedResourceManager().GetLocalizedString("PressAndHoldCTRL")
#End Region

#Region "Constructor and protected Statements"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The item order matters: 0 is current view, 1 is project and 2 is common practice.
        ' DesignMapOnly and Search_Load select items by these positions, while GetSearchString and
        ' the layout handler compare the shown text against the same localized strings.
        cboSearchScope.Items.AddRange(New Object() {GetLocalizedString("cboCurrentView"), GetLocalizedString("cboProject"), GetLocalizedString("cboCommonPractice")})

    End Sub

#End Region

#Region "Properties"

#End Region

#Region "Event Definitions"

    ''' <summary>
    ''' Raised from trvResult_AfterSelect with the Tag of the selected tree node.
    ''' </summary>
    Public Event ShowResult As ShowResultEventHandler
#End Region

#End Region

#Region "Event Processing Procedures"

#End Region

    ''' <summary>
    ''' A non-null map also replaces Project with the map's own project, while setting Nothing keeps
    ''' the previous project. Rebuilding the status menu here discards any status filter already
    ''' chosen.
    ''' </summary>
    Public WriteOnly Property DesignMap() As KNDesignMap
        Set(ByVal Value As KNDesignMap)
            m_designMap = Value
            If (m_designMap IsNot Nothing) Then
                Project = m_designMap.Project
            End If

            enableControls()
            SetupStatusesMenu()

        End Set

    End Property

    ''' <summary>
    ''' Only the project name box and the enabled state are refreshed. The status menu is rebuilt
    ''' only by the DesignMap setter, which assigns Project before building the menu.
    ''' </summary>
    Public Property Project() As KNProject
        Get
            Return (m_project)
        End Get
        Set(ByVal Value As KNProject)
            m_project = Value
            If m_project IsNot Nothing Then
                txtProjectName.Text = m_project.DisplayName
            Else
                txtProjectName.Text = ""
            End If

            ' When changing the project, enable des. the SearchButton
            enableControls()

        End Set
    End Property

    ''' <summary>
    ''' Changing SelectedIndex raises cboSearchScope_SelectedIndexChanged when the index actually
    ''' changes, so the form is also laid out again.
    ''' </summary>
    Public Property DesignMapOnly() As Boolean

        Get
            Return (m_searchDMOnly)
        End Get
        Set(ByVal Value As Boolean)

            m_searchDMOnly = Value

            If Value Then
                ' If only the design map is to be searched,
                '  set the search scope to design map and disable the scope controls
                cboSearchScope.SelectedIndex = 0
                cboSearchScope.Enabled = False
                lblScope.Enabled = False

            Else
                ' If a project is to be searched as well, set the search scope to project
                cboSearchScope.Enabled = True
                lblScope.Enabled = True

                cboSearchScope.SelectedIndex = 1
            End If

        End Set
    End Property

    ''' <summary>
    ''' Handles three cases. Typed text runs a search in the chosen scope. With no text but a status
    ''' filter set, every node of the current map that passes the filter is listed, whatever the
    ''' scope. Otherwise the user is prompted for text.
    ''' </summary>
    Private Sub cmdFind_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdFind.Click

        Dim searchSetting As KNSearchSetting = GetSearchString()

        If searchSetting IsNot Nothing Then
            Cursor = Windows.Forms.Cursors.WaitCursor
            DoSearch(searchSetting)
            Cursor = Windows.Forms.Cursors.Arrow

        ElseIf (0 < m_statusFilter.Count) Then
            Cursor = Windows.Forms.Cursors.WaitCursor
            SearchDesignMap(Nothing)
            Cursor = Windows.Forms.Cursors.Arrow

        Else
            KNMsgBox("EnterString")
            cboFindText.Focus()
        End If

    End Sub

    ' This functions pad the objects and their attributes into a need-to-search string
    Private Function GetSearchString() As KNSearchSetting

        ' Returns Nothing when the trimmed text is empty. Otherwise, as a side effect, it also
        ' adds the text to the dropdown history.
        Dim searchSetting As New KNSearchSetting()
        Dim stringSought As String = Trim(cboFindText.Text)

        ' Under Option Strict Off the length is used as a Boolean, so any nonzero length counts as
        ' True. For example, "  abc " is trimmed to "abc", whose length 3 is True.
        If Len(stringSought) Then
            ' Add to the dropdown list
            AddToCombo(stringSought)
            searchSetting.StringSought = stringSought

            ' cboPlace holds only the localized name entry loaded in Search_Load, so an empty
            ' value falls back to that same entry.
            searchSetting.SearchPlace = cboPlace.Text
            If searchSetting.SearchPlace = "" Then
                ' The user enter a string and hit ENTER or presses the Search button
                searchSetting.SearchPlace = GetLocalizedString("strName")
            End If

            searchSetting.WholeWord = chkFindWholeWord.Checked
            searchSetting.MatchCase = chkMatchCase.Checked

            'Limit searcha among the current project and its open subproject at the current level
            Select Case cboSearchScope.Text
                ' The scope is chosen by the displayed text. Subprojects are included only in
                ' project scope, and only when chkAccrossProject is checked.
                Case GetLocalizedString("cboProject")
                    searchSetting.CrossProject = True
                    searchSetting.IncludeSubprojects = chkAccrossProject.Checked
                Case GetLocalizedString("cboCommonPractice")
                    searchSetting.SearchCPMs = True
                ' Covers current view and any text that matches neither localized string.
                Case Else
                    searchSetting.CrossProject = False
                    searchSetting.SearchCPMs = False
            End Select

            Return searchSetting

        Else
            Return Nothing

        End If

    End Function


    ' Always add to the list
    Private Sub AddToCombo(ByRef in_soughtString As String)

        Dim index As Short
        Dim found As Boolean

        'search over the entire ItemsCollection
        For index = 0 To cboFindText.Items.Count - 1
            ' With Option Strict Off this compares the Object item and the string late-bound, so a
            ' string already in the list is not added a second time.
            If cboFindText.Items.Item(index) = in_soughtString Then
                found = True
                Exit For
            End If
        Next index
        'If the string was NOT found in the list then add
        If found = False Then
            cboFindText.Items.Add(in_soughtString)
        End If

    End Sub

    ''' <summary>
    ''' SearchCPMs takes precedence over CrossProject, and anything else searches only the current
    ''' design map. GetSearchString never sets both flags, so each scope maps to one routine.
    ''' </summary>
    Private Sub DoSearch(ByVal searchSetting As KNSearchSetting)

        If searchSetting.SearchCPMs Then
            SearchCPMs(searchSetting)

        ElseIf searchSetting.CrossProject Then
            SearchProject(searchSetting)

        Else
            SearchDesignMap(searchSetting)
        End If
    End Sub

    Private Sub SearchProject(ByVal serachSetting As KNSearchSetting)
        If serachSetting IsNot Nothing Then
            trvResult.Nodes.Clear()

            ' With no project selected yet, the user is asked to pick one. If the dialog yields
            ' none, the tree stays empty.
            If (Me.Project Is Nothing) Then
                Dim selectProjectDialogue As New KNDialogue()
                Me.Project = selectProjectDialogue.GetProject(False)
            End If

            If (Me.Project IsNot Nothing) Then

                ' This placeholder is visible only while Project.Search runs, because
                ' ShowSearchResult clears the tree before rebuilding it.
                Dim searchingNode As TreeNode = trvResult.Nodes.Add(GetLocalizedString("strSearching"))

                ' Send messages to the project
                Dim projectResult As SearchResult = Me.Project.Search(serachSetting)

                ShowSearchResult(projectResult)

            End If

        End If
    End Sub

    Private Sub SearchCPMs(ByVal searchSetting As KNSearchSetting)

    End Sub

    ''' <summary>
    ''' Builds three root categories, for design maps, containers and CPMs, each labeled with a
    ''' count from the result. The roots carry no Tag, so selecting one raises no event.
    ''' </summary>
    Private Sub ShowSearchResult(ByVal in_result As SearchResult)
        Dim dMap As KNDesignMap
        Dim nodeOfDM As KNDesignMapNode
        Dim dmCatNode As TreeNode
        Dim containerCatNode As TreeNode
        Dim cpmCatSCNode As TreeNode
        Dim dMapSCNode As TreeNode
        Dim cpmNode As TreeNode
        Dim containerNode As KNContainerTreeNode
        Dim cpmSCTSCNde As SearchResult.CPMTreeNodeSR
        Dim nodeOfCPM As KNDesignMapNode

        trvResult.Nodes.Clear()

        If (in_result IsNot Nothing) Then

            ' Don't include components (Task definitions)
            dmCatNode = trvResult.Nodes.Add(String.Format(GetLocalizedString("strDesignMapsTreeNode"), in_result.DesignMaps.Count))
            For Each dMap In in_result.DesignMaps
                If Not dMap.IsComponent AndAlso (dMap.Nodes.Count > 0) Then
                    dMapSCNode = dmCatNode.Nodes.Add(dMap.Name)
                    dMapSCNode.Tag = dMap

                    For Each nodeOfDM In dMap.Nodes
                        ' Each child is tagged with its KNDesignMapNode. On selection the parent's
                        ' Tag, here the map, is raised first.
                        dMapSCNode.Nodes.Add(nodeOfDM.KNNode.ShortText).Tag = nodeOfDM
                    Next nodeOfDM

                    dMapSCNode.Expand()

                End If

            Next dMap

            ' Containers form a flat list with no child entries.
            containerCatNode = trvResult.Nodes.Add(String.Format(GetLocalizedString("strContainersTreeNode"), CStr(in_result.ContainerTreeNodes.Count)))
            For Each containerNode In in_result.ContainerTreeNodes
                containerCatNode.Nodes.Add(containerNode.Name).Tag = containerNode
            Next containerNode

            cpmCatSCNode = trvResult.Nodes.Add(String.Format(GetLocalizedString("strCPMsTreeNode"), CStr(in_result.CPMTreeNodes.Count)))
            For Each cpmSCTSCNde In in_result.CPMTreeNodes
                cpmNode = cpmCatSCNode.Nodes.Add(cpmSCTSCNde.CPMTreeNode.Name)
                ' The CPM entry is tagged with its tree node, and its children are tagged with
                ' KNDesignMapNode, so they raise the CPM node as their parent.
                cpmNode.Tag = cpmSCTSCNde.CPMTreeNode
                For Each nodeOfCPM In cpmSCTSCNde.Nodes
                    cpmNode.Nodes.Add(nodeOfCPM.KNNode.ShortText).Tag = nodeOfCPM
                Next nodeOfCPM
            Next cpmSCTSCNde

        End If


    End Sub

    ''' <summary>
    ''' Does nothing, leaving the tree unchanged, when no design map is loaded. A Nothing setting
    ''' takes every node of the map, which is the status-only mode used by cmdFind_Click.
    ''' </summary>
    Private Sub SearchDesignMap(ByVal serachSetting As KNSearchSetting)
        If m_designMap IsNot Nothing Then
            Dim foundNodes As KNDesignMapNodes
            Dim node As KNDesignMapNode
            Dim trvNode As TreeNode, dmCatNode As TreeNode
            Dim nodeCount = 0

            ' Reset the tree view
            trvResult.Nodes.Clear()

            If serachSetting Is Nothing Then
                foundNodes = m_designMap.Nodes
            Else
                foundNodes = m_designMap.Search(serachSetting)
            End If

            dmCatNode = trvResult.Nodes.Add(GetLocalizedString("strCurrentViewTreeNode"))
            dmCatNode.Tag = m_designMap
            ' Example: with only an ID for Done in the filter, a node with status Open is skipped.
            ' A node with a null status becomes "" and is kept only if a None status was checked.
            For Each node In foundNodes

                ' if search conditions include STATUS filter, check here to see if node should be included in tree
                If (0 < m_statusFilter.Count) Then

                    ' a node without status is only included when the filter contains the blank status
                    Dim nodeStatus As String = node.KNNode.Status
                    If (nodeStatus Is Nothing) Then
                        nodeStatus = ""
                    End If

                    If ("" = nodeStatus) Then
                        If (Not m_statusFilterContainsNone) Then
                            Continue For
                        End If

                    Else
                        If Not m_statusFilter.Contains(nodeStatus) Then
                            Continue For
                        End If
                    End If
                End If

                trvNode = dmCatNode.Nodes.Add(node.KNNode.ShortText)
                trvNode.Tag = node
                nodeCount += 1
            Next
            ' Shows the count of nodes that passed the filter. For example, if 10 nodes are found
            ' and 4 pass, the label ends with "(4)".
            dmCatNode.Text = dmCatNode.Text & " (" & nodeCount & ")"
            dmCatNode.Expand()
        End If
    End Sub

    ''' <summary>
    ''' For a design map node, ShowResult is raised twice: first for the parent's Tag, the map or
    ''' CPM node, and then for the node. The same ByRef dmOpened flag is passed to both, so the
    ''' first handler can report the map as opened. Nodes without a Tag raise nothing.
    ''' </summary>
    Private Sub trvResult_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvResult.AfterSelect

        If trvResult.SelectedNode IsNot Nothing AndAlso _
        trvResult.SelectedNode.Tag IsNot Nothing Then
            Dim dmOpened = False

            If TypeOf trvResult.SelectedNode.Tag Is KNDesignMapNode Then
                RaiseEvent ShowResult(trvResult.SelectedNode.Parent.Tag, Me.Project, dmOpened)
            End If

            RaiseEvent ShowResult(trvResult.SelectedNode.Tag, Me.Project, dmOpened)

        End If

    End Sub

    ''' <summary>
    ''' Lays the form out with fixed pixel positions. In project scope cmdFind sits at 283, so the
    ''' tree top becomes 327 and its height shrinks by 327 − 280 = 47.
    ''' </summary>
    Private Sub cboSearchScope_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSearchScope.SelectedIndexChanged

        If cboSearchScope.Text = GetLocalizedString("cboProject") Then

            lblProjectName.Visible = True
            txtProjectName.Visible = True
            btnSelectProject.Visible = True
            chkAccrossProject.Visible = True
            lblScope.Visible = True
            cboSearchScope.Visible = True

            chkFindWholeWord.Top = 196
            chkMatchCase.Top = 217
            cmdFind.Top = 283
            btnAdvancedSearch.Top = cmdFind.Top
            lblResult.Top = cmdFind.Top + 24
            Line2.Top = lblResult.Top + 18
            trvResult.Location = New System.Drawing.Point(trvResult.Location.X, lblResult.Top + 20)
            trvResult.Height = trvResult.Height - (trvResult.Top - 280)

        Else
            lblProjectName.Visible = False
            txtProjectName.Visible = False
            btnSelectProject.Visible = False
            chkAccrossProject.Visible = False

            If m_searchDMOnly Then
                lblScope.Visible = False
                cboSearchScope.Visible = False
                chkFindWholeWord.Top = 151
                chkMatchCase.Top = 171
                cmdFind.Top = 191
                btnAdvancedSearch.Top = cmdFind.Top
            Else
                cmdFind.Top = 238
                btnAdvancedSearch.Top = cmdFind.Top
            End If
            lblResult.Top = cmdFind.Top + 24
            Line2.Top = lblResult.Top + 18
            trvResult.Location = New System.Drawing.Point(trvResult.Location.X, lblResult.Top + 20)
            ' When not in design-map-only mode, cmdFind is at 238, the tree top becomes 282 and
            ' the height grows by 48. In design-map-only mode cmdFind is at 191, the tree top
            ' becomes 235 and the height grows by 95.
            trvResult.Height = trvResult.Height + (330 - trvResult.Top)

            enableControls()

        End If

    End Sub

    ''' <summary>
    ''' Keeps the current project when the dialog returns none.
    ''' </summary>
    Private Sub btnSelectProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectProject.Click
        Dim selectProjectDialogue As New KNDialogue()
        Dim configurationProject As KNProject
        configurationProject = selectProjectDialogue.GetProject(False)
        If configurationProject IsNot Nothing Then
            Me.Project = configurationProject
        End If

    End Sub


    ''' <summary>
    ''' Index 0 selects current view, so a project scope set through DesignMapOnly before the form
    ''' loads is reset here.
    ''' </summary>
    Private Sub Search_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LocalizedResourceManager().LocalizeControls(Controls)
        cboPlace.Items.Clear()
        cboPlace.Items.AddRange(New Object() {GetLocalizedString("strName")})
        cboPlace.SelectedIndex = 0
        cboSearchScope.SelectedIndex = 0
        enableControls()

    End Sub


    ''' <summary>
    ''' Runs the same search as the Find button, but only when there is text. A status-only search
    ''' needs the button.
    ''' </summary>
    Private Sub cboFindText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cboFindText.KeyDown
        If e.KeyData = Keys.Enter Or e.KeyData = Keys.Enter Then
            Dim searchSetting As KNSearchSetting = GetSearchString()
            If searchSetting IsNot Nothing Then
                Cursor = Windows.Forms.Cursors.WaitCursor
                DoSearch(searchSetting)
                Cursor = Windows.Forms.Cursors.Arrow

            End If
        End If

    End Sub

    ''' <summary>
    ''' Inputs are enabled only when a design map with at least one node is loaded, and
    ''' chkAccrossProject also needs a project. Find additionally needs text or a status filter. For
    ''' example, with a map loaded and empty text, Find is disabled until a status is checked.
    ''' </summary>
    Private Sub enableControls()
        Dim isEnabled As Boolean = True

        If m_designMap Is Nothing OrElse m_designMap.Nodes.Count = 0 Then
            isEnabled = False
        End If

        btnAdvancedSearch.Enabled = isEnabled
        cboFindText.Enabled = isEnabled
        cboPlace.Enabled = isEnabled
        chkAccrossProject.Enabled = isEnabled AndAlso m_project IsNot Nothing
        chkFindWholeWord.Enabled = isEnabled
        chkMatchCase.Enabled = isEnabled

        ' if user hasn't selected any options and has not entered a string, disable the search button
        If (isEnabled AndAlso cboFindText.Text.Trim = "" AndAlso m_statusFilter.Count = 0) Then
            isEnabled = False

        End If
        cmdFind.Enabled = isEnabled


    End Sub

    Private Sub cboFindText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFindText.TextChanged
        enableControls()

    End Sub

    ''' <summary>
    ''' The button is disabled while the repository is queried. The Finally block restores it
    ''' through enableControls, even after the early Exit Sub or an exception.
    ''' </summary>
    Private Sub OnAdvancedSearch(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdvancedSearch.Click
        btnAdvancedSearch.Enabled = False

        Try
            Dim searchedDocuments As SortedList
            searchedDocuments = New SortedList
            ' searchedDocuments is filled with document references as keys. When the call returns
            ' False, the existing results are left in place. With zero matches, the tree is
            ' cleared and left without even a header.
            If g_repository.SearchDocumentsInDesignMap(m_designMap, searchedDocuments) Then
                trvResult.Nodes.Clear()
                If searchedDocuments.Count = 0 Then Exit Sub

                Dim kndmNodes As New ArrayList


                'Retrieve the design map nodes' documents
                Dim mapNode As KNDesignMapNode
                For Each mapNode In m_designMap.Nodes
                    If mapNode.KNNode IsNot Nothing AndAlso _
                    mapNode.KNNode.LegacyObject IsNot Nothing AndAlso _
                    mapNode.KNNode.LegacyObject.Document IsNot Nothing Then

                        ' The key is the document ID, except for the LOGICAL_DOCUMENT ID, which
                        ' matches on the legacy object's Reference instead.
                        Dim docReference As String = mapNode.KNNode.LegacyObject.Document.ID
                        If "LOGICAL_DOCUMENT" = docReference Then
                            docReference = mapNode.KNNode.LegacyObject.Reference
                        End If

                        If searchedDocuments.Contains(docReference) Then
                            kndmNodes.Add(mapNode)
                        End If
                    End If
                Next

                Dim searchedNode As KNDesignMapNode
                Dim dmCatNode As TreeNode, searchedNodeCount As Integer
                Dim searchedNodeTreeNode As TreeNode

                dmCatNode = trvResult.Nodes.Add(GetLocalizedString("strCurrentViewTreeNode"))
                searchedNodeCount = 0
                dmCatNode.Tag = m_designMap

                ' Applies the same status filter as SearchDesignMap, so both result lists follow
                ' one rule.
                For Each searchedNode In kndmNodes

                    'If search conditions include STATUS filter, check here to see if node should be included in tree
                    If (0 < m_statusFilter.Count) Then

                        ' a node without status is only included when the filter contains the blank status
                        Dim nodeStatus As String = searchedNode.KNNode.Status
                        If (nodeStatus Is Nothing) Then
                            nodeStatus = ""
                        End If

                        If ("" = nodeStatus) Then
                            If (Not m_statusFilterContainsNone) Then
                                Continue For
                            End If

                        Else
                            If Not m_statusFilter.Contains(nodeStatus) Then
                                Continue For
                            End If
                        End If
                    End If

                    searchedNodeTreeNode = dmCatNode.Nodes.Add(searchedNode.KNNode.ShortText)
                    searchedNodeTreeNode.Tag = searchedNode
                    searchedNodeCount = searchedNodeCount + 1
                Next
                dmCatNode.Text = dmCatNode.Text & " (" & searchedNodeCount & ")"
                dmCatNode.Expand()
            End If
        Finally
            enableControls()
        End Try
    End Sub
#Region "Status filtering"

    Private Sub OnSelectStatus(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSelectStatus.Click

        ' Opens the menu just below the status text box.
        Dim statusGrip As New System.Drawing.Point(txtStatusList.Left, txtStatusList.Bottom)

        m_mnuStatuses.Show(Me, statusGrip)

    End Sub

    ''' <summary>
    ''' Discards the old menu and filter and starts over with the default All text. Both a map and a
    ''' project are needed, or the button stays disabled and the menu stays empty.
    ''' </summary>
    Private Sub SetupStatusesMenu()

        ' default status filter is save all nodes
        Me.txtStatusList.Text = m_statusMnuItemAllText

        ' clear the status list - rebuild it
        If m_mnuStatuses IsNot Nothing Then
            m_mnuStatuses.Dispose()
        End If
        m_mnuStatuses = New ContextMenuStrip
        m_statusFilter.Clear()
        m_statusFilterContainsNone = False

        ' need project, dm in order to continue
        If (m_designMap Is Nothing Or m_project Is Nothing) Then
            btnSelectStatus.Enabled = False
            Return
        End If

        ' add the all-inclusive menu item
        CType(m_mnuStatuses.Items.Add(m_statusMnuItemAllText, Nothing, AddressOf OnStatusSelect), ToolStripMenuItem).ToolTipText = m_statusMnuItemTooltip

        ' enable the menu button since designmap is loaded
        Me.btnSelectStatus.Enabled = True

        Dim statuses As KNStatuses = g_system.GetStatuses()
        If statuses IsNot Nothing Then

            ' add all the statuses of the system to the select status menu
            For Each status As KNStatus In statuses

                ' create the new menu item
                Dim newItem = CType(m_mnuStatuses.Items.Add(status.DisplayName, status.BlockPicture, AddressOf OnStatusSelect), ToolStripMenuItem)
                ' The Tag carries the KNStatus, whose ID becomes the filter key.
                newItem.Tag = status
                newItem.ToolTipText = m_statusMnuItemTooltip

            Next status 'the for loop that adds statuses to contextMenuStrip

        End If

    End Sub

    ''' <summary>
    ''' Example: clicking Open with CTRL held keeps other checks, checks Open and sets the
    ''' multi-select flag. Next, clicking Done without CTRL still keeps the checks, because the flag
    ''' is set, and then clears the flag, so a third plain click unchecks everything first.
    ''' </summary>
    Private Sub OnStatusSelect(eventSender As System.Object, eventArgs As System.EventArgs)

        Dim mnuItem As ToolStripMenuItem = eventSender
        ' The modifier keys are read at click time, not when the menu opened.
        Dim useMultiMode = CBool((Control.ModifierKeys And Keys.Control) = Keys.Control)

        ' handle single select mode
        If (Not useMultiMode And Not m_statusMultiSelect) Or mnuItem.Tag Is Nothing Then
            For Each item As ToolStripMenuItem In m_mnuStatuses.Items
                item.Checked = False
            Next
        End If

        ' reset the filter
        m_statusFilter.Clear()
        m_statusFilterContainsNone = False
        If (mnuItem.Tag IsNot Nothing) Then
            mnuItem.Checked = Not mnuItem.Checked
        End If
        Me.txtStatusList.Text = ""

        ' loop through all the menu items, add the check one to the list
        For Each mnuItemObj As Object In m_mnuStatuses.Items
            mnuItem = mnuItemObj
            If mnuItem.Checked Then

                ' add to filter
                If (0 < Me.txtStatusList.Text.Length) Then
                    Me.txtStatusList.Text &= ", "
                End If

                Me.txtStatusList.Text &= mnuItem.Text

                Dim knstat As KNStatus = mnuItem.Tag
                If (knstat IsNot Nothing) Then
                    m_statusFilter.Add(knstat.ID, knstat.DisplayName)

                    ' keep track do we include blank status (aka "None")
                    If (knstat.IsNone) Then
                        m_statusFilterContainsNone = True
                    End If
                End If
            End If
        Next mnuItemObj

        ' set the value to ALL if no status list
        If (Me.txtStatusList.Text.Length = 0) Then
            ' Item 0 is the All entry, so an empty selection shows the same text as the default.
            Me.txtStatusList.Text = m_mnuStatuses.Items(0).Text
        End If

        ' replace the comma with carriage returns because they look better in the tooltip
        Dim toolTipOfStatuses As String = Me.txtStatusList.Text
        ' Puts each status on its own line in the tooltip. The space after each comma stays at the
        ' start of the next line.
        toolTipOfStatuses = toolTipOfStatuses.Replace(",", vbCrLf)
        Me.toolTipStatuses.SetToolTip(Me.txtStatusList, toolTipOfStatuses)

        ' save off the multi status select mode for future calls here
        m_statusMultiSelect = useMultiMode

        ' if multi-select mode, show the status list again
        If (useMultiMode) Then
            ' Reopening the menu keeps it available for further CTRL picks.
            Dim statusGrip As New System.Drawing.Point(Me.txtStatusList.Left, Me.txtStatusList.Bottom)
            m_mnuStatuses.Show(Me, statusGrip)
        End If

        ' A changed filter can by itself enable or disable Find when no text is entered.
        enableControls()
    End Sub

#End Region

    ''' <summary>
    ''' in_mapOrNode is the selected tree node's Tag, which may be a map, container, CPM node or
    ''' design map node. out_dmOpened is ByRef so that handlers can pass state between the two
    ''' raises.
    ''' </summary>
    Public Delegate Sub ShowResultEventHandler(ByVal in_mapOrNode As Object, ByVal in_refProject As KNProject, ByRef out_dmOpened As Boolean)
End Class
