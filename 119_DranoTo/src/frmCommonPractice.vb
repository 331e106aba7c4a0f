' Lets the operator either pick an existing common practice from a folder tree or create a new one
' in a chosen folder, handing the result back through GetCPM. On load, SetupCPM fills trvCPM with
' folder entries only, which are entries with an empty KnowledgeStoreID, and builds any missing
' parents recursively. Selecting a folder lists its leaf entries in lstCPM through ShowCPMFolder.
' OpenAfterAdd should be set before the form is shown: in add mode a floating text box over the
' last list row takes the new name, and OK calls AddCPMName; otherwise OK or a double click
' resolves the selected row into m_cpm. The form only hides itself, so the caller reads GetCPM
' afterwards, where Nothing means cancel or no result.
Option Strict Off
Option Explicit On

Friend Class frmCommonPractice
	Inherits System.Windows.Forms.Form
	'**********************************************************************
	'
	' FUNCTION:		frmCommonPractice
	'
	' PURPOSE:		Allows operator to manage (Delete, add, merge, split),
	'               one Common Practice (Leaf).
	'
	'**********************************************************************
	
	Private m_cpm As KNCPM
	''' <summary>
	''' Folder whose contents are listed and which scopes name checks and new folders; it stays
	''' Nothing until a tree node with a Tag is selected, and while it is Nothing NameExists reports
	''' False for every name.
	''' </summary>
	Private m_currentCPMFolder As KNCPMTreeNode
	''' <summary>
	''' True for add mode (type a new name), False for open mode (pick an existing entry).
	''' </summary>
	Private m_openAfterAdd As Boolean

	Public Sub New()

        MyBase.New()
        InitializeComponent()
        ' All captions come from the localized string table, so the designer texts are replaced at
        ' construction.
        btnFolder.Text = GetLocalizedString("strFolder")
        btnCPM.Text = GetLocalizedString("strCPM")
        cmdOK.Text = GetLocalizedString("OKButton")
        cmdCancel.Text = GetLocalizedString("CancelButton")
        cmdAddFolder.Text = GetLocalizedString("strNewFolder")
        mnuFolderAdd.Text = GetLocalizedString("strAddFolder")
        Me.Text = GetLocalizedString("strManageCPM")
	End Sub
	
	Public Property OpenAfterAdd() As Boolean
		Get
			OpenAfterAdd = m_openAfterAdd
		End Get
		Set(ByVal Value As Boolean)
			' Changing the mode discards any earlier result and hides the name box; OK starts
			' disabled in both modes and is enabled later by a tree selection, a list click or
			' typing.
			m_cpm = Nothing
			txtNewCPMName.Visible = False
			m_openAfterAdd = Value
			If (m_openAfterAdd = True) Then
				cmdOK.Enabled = False
				Me.Text = GetLocalizedString("strNewCPM")
			Else
				Me.Text = GetLocalizedString("strOpenCPM")
				cmdOK.Enabled = False
			End If
		End Set
	End Property
	
	''' <summary>
	''' Returns Nothing after Cancel, and also when the dialog is hidden before an add or selection
	''' has set m_cpm.
	''' </summary>
	Public Function GetCPM() As KNCPM
		GetCPM = m_cpm
	End Function
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		m_cpm = Nothing
		Me.Visible = False
	End Sub

	''' <summary>
	''' In add mode a blank or all-space name is ignored silently. Because AddCPMName takes its
	''' argument ByRef, VB writes the stripped name back into the text box, and on failure the form
	''' stays open with focus returned there.
	''' </summary>
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		If (m_openAfterAdd = True) Then
			If (txtNewCPMName.Text.Trim <> "") Then
				If (AddCPMName(txtNewCPMName.Text) = True) Then
					Me.Visible = False
				Else
					txtNewCPMName.Focus()
				End If
			End If
		Else
			If (lstCPM.SelectedItems.Count > 0) Then
				Dim cpm_node As KNCPMTreeNode
				cpm_node = CType(lstCPM.SelectedItems(0).Tag, KNCPMTreeNode)
				' The selected row's Tag is resolved to a full KNCPM; if that yields Nothing the
				' dialog stays open and reports that nothing is selected.
				m_cpm = KNCPMTree.GetCPM(cpm_node)
				If Not m_cpm Is Nothing Then
					Me.Visible = False
				Else
					KNMsgBox("NothingSelected")
				End If
			Else
                KNMsgBox("NothingSelected")
            End If
        End If
    End Sub

    Private Sub frmCommonPractice_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' The tree is rebuilt first, then the result is cleared so that a load never leaves an old
        ' m_cpm behind.
        SetupCPM()
        m_cpm = Nothing
    End Sub

    ''' <summary>
    ''' Case-insensitive match by lowercasing both sides, over every node (folder or leaf) whose
    ''' parent is m_currentCPMFolder; for example "Alpha" and "ALPHA" in the same folder count as a
    ''' duplicate, while the same name in another folder does not.
    ''' </summary>
    Private Function NameExists(ByVal in_name As String) As Boolean
        Dim sys As New KNSystem
        Dim bExist As Boolean = False
        Dim cpmNode As KNCPMTreeNode

        For Each cpmNode In g_cpmTree.GetCPMNodes()
            If (Not m_currentCPMFolder Is Nothing) AndAlso (cpmNode.ParentID = m_currentCPMFolder.ID And in_name.ToLower = cpmNode.Name.ToLower) Then
                bExist = True
                Exit For
            End If
        Next cpmNode

        Return (bExist)
    End Function

    ''' <summary>
    ''' The popup event simply runs the same add flow as a click.
    ''' </summary>
    Public Sub mnuAddCPM_Popup(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        mnuAddCPM_Click(eventSender, eventArgs)
    End Sub

    Public Sub mnuAddCPM_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        AddCPM()
    End Sub

    ''' <summary>
    ''' Prompts repeatedly, seeding each prompt with the last text entered, until a name passes
    ''' every check or the user returns an empty string, which ends the loop and adds nothing. Names
    ''' must be 1 to 49 characters after trimming and control-character stripping; a 50-character
    ''' name is rejected.
    ''' </summary>
    Private Sub AddCPM()
        Dim cpmName As String
        Dim gotValidName As Boolean = False

        cpmName = ("CPMName")
        While ((cpmName <> "") And (gotValidName = False))
            cpmName = (StripControlChar(Trim(KNInputBox("InputCMPName", cpmName))))
            If (Len(cpmName) > 0) Then
                If (Len(cpmName) = 0 Or Len(cpmName) >= 50) Then
                    KNMsgBox("NameTooLong")
                ElseIf (IsStringValidName(cpmName) = False) Then
                    KNMsgBox("InvalidChars", "/:*?""<>|\")
                ElseIf (NameExists(cpmName)) Then
                    KNMsgBox("AlreadyExist", cpmName)
                Else
                    gotValidName = True
                End If
            End If
        End While

        ' AddCPMName repeats the validation and also needs a folder selected in the tree.
        If (cpmName <> "") Then
            AddCPMName(cpmName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when g_cpmTree.AddCPM returns an object. Checks run in order: length (1 to 49),
    ''' characters, a selected folder with a Tag, then duplicates; only the first failing check
    ''' shows a message.
    ''' </summary>
    Private Function AddCPMName(ByRef in_name As String) As Boolean
        Dim cpmNode As KNCPM
        Dim newItem As System.Windows.Forms.ListViewItem
        Dim ret As Boolean

        in_name = StripControlChar(in_name)
        If (Len(in_name) = 0 Or Len(in_name) >= 50) Then
            KNMsgBox("NameTooLong")
            ret = False
        ElseIf (IsStringValidName(in_name) = False) Then
            KNMsgBox("InvalidChars", "/:*?""<>|\")
            ret = False
        ElseIf (trvCPM.SelectedNode.Tag Is Nothing) Then
            'If we want to open AfterAdd, maybe just create a CPM folder somewhere
            'and return this CPM BUT we need to add him in the CPMTree too
            KNMsgBox("SelectFolder")
            ret = False
        ElseIf (NameExists(in_name) = True) Then
            KNMsgBox("AlreadyExist", in_name)
            ret = False
        Else
            ' The folder is taken from the current tree selection just before the add, so the new
            ' entry lands in the folder the user is looking at.
            m_currentCPMFolder = CType(trvCPM.SelectedNode.Tag, KNCPMTreeNode)
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
            cpmNode = g_cpmTree.AddCPM(m_currentCPMFolder, in_name)
            Me.Cursor = System.Windows.Forms.Cursors.Arrow

            ' A result without a CPMNode still counts as success, but then no row is added and
            ' m_cpm keeps its previous value.
            If Not cpmNode Is Nothing Then
                If Not cpmNode.CPMNode Is Nothing Then
                    newItem = lstCPM.Items.Add(cpmNode.Name)
                    newItem.Tag = cpmNode.CPMNode
                    m_cpm = cpmNode
                End If
                ret = True
            Else
                KNMsgBox("OperationFailed")
                ret = False
            End If
        End If
        AddCPMName = ret
    End Function

    ''' <summary>
    ''' Same prompt loop as AddCPM, but it checks only the length and duplicates within the current
    ''' folder.
    ''' </summary>
    Private Sub AddFolder()
        Dim folderName As String
        Dim gotValidName As Boolean = False

        folderName = "FolderName"
        While ((folderName <> "") And (gotValidName = False))
            folderName = StripControlChar(Trim(KNInputBox("InputCMPFolderName", folderName)))
            If (Len(folderName) > 0) Then
                If (Len(folderName) >= 50) Then
                    KNMsgBox("NameTooLong")
                ElseIf (NameExists(folderName)) Then
                    KNMsgBox("AlreadyExist", folderName)
                Else
                    gotValidName = True
                End If
            End If
        End While

        If (folderName <> "") Then
            AddFolderName(folderName)
        End If
    End Sub

    ''' <summary>
    ''' Creates a folder under m_currentCPMFolder; the empty KnowledgeStoreID is what marks the new
    ''' node as a folder rather than a leaf throughout this form.
    ''' </summary>
    Private Function AddFolderName(ByRef in_name As String) As Boolean
        Dim cpmNode As New KNCPMTreeNode
        Dim newTreeNode As System.Windows.Forms.TreeNode

        If (Len(in_name) = 0 Or Len(in_name) >= 50) Then
            KNMsgBox("NameTooLong")
            AddFolderName = False
        ElseIf (trvCPM.SelectedNode Is Nothing) Then
            KNMsgBox("SelectFolder")
            AddFolderName = False
        ElseIf (m_currentCPMFolder Is Nothing) Then
            KNMsgBox("SelectFolder")
            AddFolderName = False
        ElseIf (NameExists(in_name) = True) Then
            KNMsgBox("AlreadyExist", in_name)
            AddFolderName = False
        Else
            cpmNode.Name = in_name
            cpmNode.KnowledgeStoreID = ""
            cpmNode.ParentID = m_currentCPMFolder.ID
            cpmNode = g_cpmTree.AddCPMNode(cpmNode)
            If Not cpmNode Is Nothing Then
                newTreeNode = trvCPM.SelectedNode.Nodes.Add(cpmNode.Name)
                newTreeNode.Tag = cpmNode
                ' Setting SelectedNode raises AfterSelect, which makes the new folder current and
                ' lists its contents before ShowCPMFolder runs again.
                trvCPM.SelectedNode = newTreeNode
                ShowCPMFolder(cpmNode.ID)
                AddFolderName = True
            Else
                KNMsgBox("OperationFailed")
                AddFolderName = False
            End If
        End If
    End Function


    ''' <summary>
    ''' Clears both views and rebuilds the tree from every folder entry; leaves are skipped here and
    ''' appear only when their folder is selected.
    ''' </summary>
    Private Sub SetupCPM()
        Dim cpmTree As KNCPMTree
        Dim cpmNode As KNCPMTreeNode
        Dim cpmNodes As ArrayList

        cpmTree = g_system.GetCPMTree()

        lstCPM.Items.Clear()
        trvCPM.Nodes.Clear()
        cpmNodes = cpmTree.GetCPMNodes
        For Each cpmNode In cpmNodes
            If Not cpmNode Is Nothing Then
                If (cpmNode.KnowledgeStoreID = "") Then
                    AddCPMToTree(cpmNode, cpmTree)
                End If
            End If
        Next cpmNode
    End Sub

    'Recursively lookup parent before actually adding the node in the
    'TreeView. Return the added node so the calling parent of this one can
    'grad it and add its children.
    Private Function AddCPMToTree(ByVal in_cpm As KNCPMTreeNode, ByVal in_CPMTree As KNCPMTree) As System.Windows.Forms.TreeNode
        Dim rTreeNode As System.Windows.Forms.TreeNode
        Dim tmpTreeNode As System.Windows.Forms.TreeNode

        'If the object we try to add is invalid, or if the object
        'we try to add is already there or if we are adding a LEAF
        'just return. Leaf appears in the listview only, not in the tree.
        If (in_cpm Is Nothing) Or (in_CPMTree Is Nothing) Then Return Nothing
        ' A non-empty KnowledgeStoreID marks a leaf, and leaves never become tree nodes.
        If (in_cpm.KnowledgeStoreID <> "") Then Return Nothing

        ' A ParentID of "INI0" places the folder at the root of the tree view.
        If (in_cpm.ParentID = "INI0") Then
            'If we are in the root of the CPM Folders
            tmpTreeNode = FindCPMTreeNode(in_cpm.ID, Nothing)
            ' Reuses a node that is already present, for example one created earlier as a parent
            ' of a deeper folder, so no duplicates appear.
            If Not tmpTreeNode Is Nothing Then
                rTreeNode = tmpTreeNode
            Else
                rTreeNode = trvCPM.Nodes.Add(in_cpm.Name)
                rTreeNode.Tag = in_cpm
            End If
        Else
            'If we are in a CPM folder (sub folder)
            tmpTreeNode = FindCPMTreeNode(in_cpm.ID, Nothing)
            If Not tmpTreeNode Is Nothing Then
                rTreeNode = tmpTreeNode
            Else
                'If we do not find the parent, recursively call ourself with the parent:
                tmpTreeNode = FindCPMTreeNode(in_cpm.ParentID, Nothing)
                If (tmpTreeNode Is Nothing) Then
                    tmpTreeNode = AddCPMToTree(in_CPMTree.GetCPMNode(in_cpm.ParentID), in_CPMTree)
                End If
                'If we have found (or just added) the parent:
                If Not tmpTreeNode Is Nothing Then
                    Dim trNode As System.Windows.Forms.TreeNode
                    trNode = tmpTreeNode.Nodes.Add(in_cpm.Name)
                    trNode.Tag = in_cpm
                    rTreeNode = trNode
                End If
            End If
        End If

        AddCPMToTree = rTreeNode
    End Function

    ''' <summary>
    ''' Lists the leaves whose parent is in_NodeId, using image index 3 for each row.
    ''' </summary>
    Private Sub ShowCPMFolder(ByVal in_NodeId As String)
        Dim cpmTree As KNCPMTree
        Dim tmpCPM As KNCPMTreeNode

        lstCPM.Items.Clear()
        Dim sys As New KNSystem
        cpmTree = g_system.GetCPMTree
        If Not cpmTree Is Nothing Then
            For Each tmpCPM In cpmTree.GetCPMNodes
                If Not tmpCPM Is Nothing Then
                    If (tmpCPM.ParentID = in_NodeId And tmpCPM.KnowledgeStoreID <> "") Then
                        Dim it As System.Windows.Forms.ListViewItem
                        it = lstCPM.Items.Add(tmpCPM.Name)
                        it.ImageIndex = 3
                        it.Tag = tmpCPM
                    End If
                End If
            Next tmpCPM
            If Me.OpenAfterAdd Then
                ' Blank placeholder row with no Tag; ShowTextBox positions the name box over it
                ' because it is the last item.
                lstCPM.Items.Add(" ")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search from in_root, or from every top-level node when in_root is Nothing.
    ''' It returns Nothing when no node matches, including on an empty tree, or when any
    ''' exception occurs.
    ''' </summary>
    Private Function FindCPMTreeNode(ByVal in_cpmNodeID As String, _
                             ByVal in_root As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode
        Dim tmpNode As System.Windows.Forms.TreeNode

        Try
            If in_root Is Nothing Then
                For Each tmpNode In trvCPM.Nodes
                    tmpNode = FindCPMTreeNode(in_cpmNodeID, tmpNode)
                    If Not tmpNode Is Nothing Then
                        FindCPMTreeNode = tmpNode
                        Exit Function
                    End If
                Next
                Exit Function
            End If

            If CType(in_root.Tag, KNCPMTreeNode).ID = in_cpmNodeID Then
                FindCPMTreeNode = in_root
                Exit Function
            Else
                For Each tmpNode In in_root.Nodes
                    tmpNode = FindCPMTreeNode(in_cpmNodeID, tmpNode)
                    If Not tmpNode Is Nothing Then
                        FindCPMTreeNode = tmpNode
                        Exit Function
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' A node without a Tag disables OK and new-folder actions. Otherwise the node becomes the
    ''' current folder, its leaves are listed and the name box is placed again, since the list rows
    ''' have changed.
    ''' </summary>
    Private Sub trvCPM_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvCPM.AfterSelect
        If ((trvCPM.SelectedNode Is Nothing) Or (trvCPM.SelectedNode.Tag Is Nothing)) Then
            cmdOK.Enabled = False
            cmdAddFolder.Enabled = False
        Else
            cmdOK.Enabled = True
            cmdAddFolder.Enabled = True
            txtNewCPMName.Visible = False
            m_currentCPMFolder = CType(trvCPM.SelectedNode.Tag, KNCPMTreeNode)
            ShowCPMFolder(CType(trvCPM.SelectedNode.Tag, KNCPMTreeNode).ID)
            ShowTextBox()
        End If
    End Sub

    Private Sub lstCPM_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstCPM.MouseDown
        Dim lstItem As System.Windows.Forms.ListViewItem
        lstItem = lstCPM.GetItemAt(e.X, e.Y)
    End Sub

    Private Sub lstCPM_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstCPM.DoubleClick
        If (m_openAfterAdd = False) Then
            If (Not lstCPM.SelectedItems Is Nothing) AndAlso (lstCPM.SelectedItems.Count > 0) Then
                Dim cpmNode As KNCPMTreeNode
                cpmNode = CType(lstCPM.SelectedItems(0).Tag, KNCPMTreeNode)
                If Not cpmNode Is Nothing Then
                    m_cpm = KNCPMTree.GetCPM(cpmNode)
                    Me.Visible = False
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' In add mode the list itself is not used for input, so focus moves on to the name box.
    ''' </summary>
    Private Sub lstCPM_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstCPM.GotFocus
        If (Me.OpenAfterAdd = True) Then
            ShowTextBox()
            txtNewCPMName.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Places the box over the last row by adding that row's offset inside the list to the list's
    ''' position on the form. It then fills in the "TypeHere" prompt with the text selected, so
    ''' typing replaces it.
    ''' </summary>
    Private Sub ShowTextBox()
        Dim LstItem As System.Windows.Forms.ListViewItem

        If (Me.OpenAfterAdd = True) AndAlso (lstCPM.Items.Count > 0) Then
            LstItem = lstCPM.Items.Item(lstCPM.Items.Count - 1)
            txtNewCPMName.Location = New Point(lstCPM.Location.X + LstItem.GetBounds(ItemBoundsPortion.ItemOnly).Location.X, _
                                               lstCPM.Location.Y + LstItem.GetBounds(ItemBoundsPortion.ItemOnly).Location.Y)
            txtNewCPMName.Text = GetLocalizedString("TypeHere")
            txtNewCPMName.SelectionStart = 0
            txtNewCPMName.SelectionLength = 100
            txtNewCPMName.Visible = True
        Else
            txtNewCPMName.Visible = False
        End If
    End Sub

    Private Sub cmdAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddFolder.Click
        AddFolder()
    End Sub

    ''' <summary>
    ''' OK stays disabled while the box is empty or still shows the prompt text.
    ''' </summary>
    Private Sub txtNewCPMName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewCPMName.TextChanged
        If (txtNewCPMName.Text = "" Or txtNewCPMName.Text = GetLocalizedString("TypeHere")) Then
            cmdOK.Enabled = False
        Else
            cmdOK.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Clearing the prompt on focus raises TextChanged, which disables OK until the user types.
    ''' </summary>
    Private Sub txtNewCPMName_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNewCPMName.GotFocus
        If (txtNewCPMName.Text = GetLocalizedString("TypeHere")) Then
            txtNewCPMName.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Toolbar and menu items are handled by their Name; only the folder-add item triggers an
    ''' action.
    ''' </summary>
    Private Sub DotNetBarManager1_ItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles DotNetBarManager1.ItemClick
        Dim aButton As DevComponents.DotNetBar.BaseItem
        aButton = CType(sender, DevComponents.DotNetBar.BaseItem)

        Select Case aButton.Name
            Case ("mnuFolderAdd") : AddFolder()
        End Select
    End Sub

    ''' <summary>
    ''' In open mode OK follows whether a row is selected; in add mode it is controlled by the text
    ''' box instead.
    ''' </summary>
    Private Sub lstCPM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstCPM.Click
        If Me.OpenAfterAdd = False Then
            If lstCPM.SelectedItems Is Nothing OrElse lstCPM.SelectedItems.Count <= 0 Then
                cmdOK.Enabled = False
            Else
                cmdOK.Enabled = True
            End If
        End If
    End Sub

End Class
