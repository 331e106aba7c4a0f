' A dialog that shows a project's containers and their folder hierarchies in a TreeView, lets the
' user pick one, and can add or rename containers and folders. Setting Project builds the tree: a
' top node tagged with a string key, one child per container tagged with its KNContainer, and
' under each container, folder nodes tagged with KNContainerTreeNode, each placed by resolving its
' ParentID against nodes already added. OK stores the selected node and hides the form, and the
' caller then reads Path, KNCContainer and ContainerTreeNode, which are all derived from that
' node. Cancel clears the selection, so those properties fall back to the node kept by an earlier
' OK, if any, and otherwise to Nothing. The context menu, its handlers and SetOKButton all work on
' the same TreeView selection.
#Region "Imports statements"
Imports DranoTo.NorteVo
#End Region

Friend Class frmSelectContainer
	Inherits System.Windows.Forms.Form

#Region "Constants"

	''' <summary>
	''' Tag for the top node. It is neither a KNContainer nor a KNContainerTreeNode, so the tag-type
	''' checks below never treat the top node as a container or a folder.
	''' </summary>
	Private Const TVWC_ROOTKEY As String = "TVWContainersRoot"

#End Region

#Region "Private data members"

	''' <summary>
	''' Top node of the tree. Every container node is added beneath it, and GetContainerPath stops
	''' when it reaches it. It is replaced each time fillInContainerTree runs with a project.
	''' </summary>
	Private m_ContainersRoot As System.Windows.Forms.TreeNode
	Private m_project As KNProject
	Private m_currentContainerTreeNode As KNContainerTreeNode
	Private m_currentContainer As KNContainer

#End Region

#Region "Public methods"
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		' Captions are set after InitializeComponent so the localized strings, looked up by key,
		' replace the designer's text.
		Me.cmdRefresh.Text = GetLocalizedString("strRefresh")
        Me.cmdCancel.Text = GetLocalizedString("CancelButton")
        Me.cmdOK.Text = GetLocalizedString("OKButton")

		Me.mnuContainer.Text = DranoTo.GetLocalizedString("strContainer")
		Me.mnuAddContainer.Text = DranoTo.GetLocalizedString("strAddContainer")
		Me.mnuAddFolder.Text = DranoTo.GetLocalizedString("strAddFolder")
		Me.mnuRename.Text = DranoTo.GetLocalizedString("strRename")
		Me.mnuRefresh.Text = DranoTo.GetLocalizedString("strRefresh")

        Me.Text = DranoTo.GetLocalizedString("strSelectContainerFolder")
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Setting the project rebuilds the whole tree and disables OK. OK stays disabled until
    ''' SetOKButton accepts a selection.
    ''' </summary>
    Public WriteOnly Property Project() As KNProject
        Set(ByVal Value As DranoTo.KNProject)
            m_project = Value
            fillInContainerTree()
            Me.cmdOK.Enabled = False
        End Set
    End Property
    ''' <summary>
    ''' The node chosen with OK: Mono clears a TreeView's selection when the dialog's window goes,
    ''' before the caller reads the properties below.
    ''' </summary>
    Private m_chosenNode As System.Windows.Forms.TreeNode

    ''' <summary>
    ''' Prefers the live selection and uses the node stored by cmdOK_Click only when nothing is
    ''' selected.
    ''' </summary>
    Private ReadOnly Property ChosenNode() As System.Windows.Forms.TreeNode
        Get
            Return If(Me.TvwContainers.SelectedNode, m_chosenNode)
        End Get
    End Property

    ''' <summary>
    ''' Example: with folder B inside folder A inside container Store, choosing B gives "/A/B",
    ''' choosing A gives "/A", choosing Store gives "/", and choosing the top node or nothing gives
    ''' "".
    ''' </summary>
    Public ReadOnly Property Path() As String
		Get
            If Me.ChosenNode Is Nothing Then
                Path = ""
            Else
                Path = GetContainerPath(Me.ChosenNode)
            End If
        End Get
    End Property
	''' <summary>
	''' Walks up from the chosen node to the container that owns it. A node above any container
	''' gives Nothing.
	''' </summary>
	Public ReadOnly Property KNCContainer() As KNContainer
		Get
			Return GetContainerByNode(ChosenNode)
		End Get
	End Property
	''' <summary>
	''' For a container node this returns a newly built object that stands for the container's root,
	''' not an object held by the tree.
	''' </summary>
	Public ReadOnly Property ContainerTreeNode() As KNContainerTreeNode
		Get
			Return GetContainerFolderByNode(ChosenNode)
		End Get
	End Property

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' The selection is stored before the form is hidden so that ChosenNode can still return it
    ''' afterwards.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        m_chosenNode = Me.TvwContainers.SelectedNode
        Me.Visible = False
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        If (Not TvwContainers.SelectedNode Is Nothing) Then
            ' Clearing the selection makes ChosenNode fall back to m_chosenNode, so a cancel
            ' reports no node unless an earlier OK stored one.
            TvwContainers.SelectedNode = Nothing
        End If
        Me.Visible = False
    End Sub

	''' <summary>
	''' Discards all nodes and the selection, then rebuilds the tree. Without a project the tree is
	''' left empty.
	''' </summary>
	Private Sub fillInContainerTree()
		Dim arr As System.Collections.ArrayList
		Dim current As DranoTo.KNContainer

		TvwContainers.Nodes.Clear()

		If Not m_project Is Nothing Then
            ' The project's display name is passed as the first argument to the localized format
            ' string.
            m_ContainersRoot = TvwContainers.Nodes.Add(String.Format(DranoTo.GetLocalizedString("strProjectsContainers"), m_project.DisplayName))
			m_ContainersRoot.Tag = TVWC_ROOTKEY
			m_ContainersRoot.Expand()

			'Populate the Container Tree from each container of the Store
			arr = m_project.GetContainers
			' Containers are added in the order GetContainers returns them.
			For Each current In arr
				Call AddContainerInTree(current)
			Next current
		End If

	End Sub

	''' <summary>
	''' Adds one container node under the top node, then each folder of that container. Any
	''' exception stops the rest of this container's folders from being added and is not reported.
	''' </summary>
	Private Sub AddContainerInTree(ByRef in_Container As DranoTo.KNContainer)
		Dim containerRoot As System.Windows.Forms.TreeNode
		Dim containerTree As System.Collections.ArrayList
		Dim containerNode As DranoTo.KNContainerTreeNode

		If Not in_Container Is Nothing Then
            Try

                containerRoot = Me.m_ContainersRoot.Nodes.Add(in_Container.Name)
                containerRoot.Tag = in_Container
                containerTree = in_Container.GetFolderTree()

                ' The folder list may be in any order. AddContainerNodeToTree adds missing parents
                ' first, and it returns folders that are already placed instead of adding them
                ' twice.
                For Each containerNode In containerTree
                    If Not containerNode Is Nothing Then
                        Call AddContainerNodeToTree(containerNode, containerTree, containerRoot)
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
		
	End Sub

	''' <summary>
	''' Places one folder and returns its tree node. If the parent is already in the tree, the
	''' folder becomes its child. If the parent is only in the list, the parent is placed first by
	''' recursion. If the parent is in neither, the folder goes directly under the container node.
	''' Example: with list [C(parent B), B(parent A), A(parent root)], placing C recurses to B, then
	''' to A; A goes under the container, B under A, C under B, and the later entries for B and A
	''' are found already placed.
	''' </summary>
	Private Function AddContainerNodeToTree(ByRef in_containerNode As DranoTo.KNContainerTreeNode, ByRef in_containerTree As System.Collections.ArrayList, ByRef containerRoot As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode
		Dim parentNode As System.Windows.Forms.TreeNode
		Dim containerMasterNode As KNContainerTreeNode

		If in_containerNode Is Nothing Then Return Nothing

		'Search in the list of existing tree nodes if it already exists, in case of recursive call
        On Error Resume Next
		' First checks whether an earlier recursive call already placed this folder.
		parentNode = Me.FindTreeNode(in_containerNode.ID, containerRoot)
		If Not parentNode Is Nothing Then
            AddContainerNodeToTree = parentNode 'It is already existing so returns it
        Else
            'Search in the list of existing tree nodes the parent container
            If in_containerNode.ParentID = "INI0" Then
                'The Parent was the root container
                parentNode = containerRoot
            Else
                ' Searches the whole subtree of this container node for the parent's ID.
                parentNode = Me.FindTreeNode(in_containerNode.ParentID, containerRoot)
            End If

            If parentNode Is Nothing Then
                'If the parentNode is still not found, we should not continue and instead 
                'we will add the parent node then add this item but a recursive call.
                containerMasterNode = FindContainerNode(in_containerNode.ParentID, in_containerTree)
                If containerMasterNode Is Nothing Then
                    ' When the parent exists nowhere, the folder is attached to the container node
                    ' and returned at once, without the child-adding step below.
                    parentNode = containerRoot.Nodes.Add(in_containerNode.Name)
                    parentNode.Tag = in_containerNode
                    Return parentNode

                Else
                    'Add recursively the parent node and its children in the tree
                    parentNode = AddContainerNodeToTree(containerMasterNode, in_containerTree, containerRoot)
                End If

            End If
            If Not parentNode Is Nothing Then
                'Now parentNode contains the ID of the parent node in which this node is added
                'It could be the Tree root node.
                Dim childTreeNode As System.Windows.Forms.TreeNode
                childTreeNode = parentNode.Nodes.Add(in_containerNode.Name)
                childTreeNode.Tag = in_containerNode
                AddContainerNodeToTree = childTreeNode
            End If
        End If 'Else

	End Function

	''' <summary>
	''' Rebuilds the tree without calling m_project.RefreshContainer, unlike the menu's refresh.
	''' </summary>
	Private Sub cmdRefresh_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRefresh.Click
        fillInContainerTree()
    End Sub

	Private Sub frmSelectContainer_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		cmdOK.Enabled = False
    End Sub

	''' <summary>
	''' Asks for a name and rejects one the project already has; otherwise it creates the container
	''' and adds its node. Nothing happens before a project has filled the tree, and input that is
	''' blank after Trim is ignored.
	''' </summary>
	Public Sub AddContainer()
		Dim strName As String
		Dim currentContainer As KNContainer

		If Not Me.m_ContainersRoot Is Nothing Then
			strName = Trim(DranoTo.KNInputBox("InputContainerName"))
			If strName <> "" Then
				If Not Me.m_project.GetContainer(strName) Is Nothing Then
                    KNMsgBox("ContainerNameExists")
                Else
					Me.m_project.AddContainer(strName)
					' The container is fetched again by name to get the object held by the
					' project, which is then shown in the tree.
					currentContainer = Me.m_project.GetContainer(strName)
					Call AddContainerInTree(currentContainer)
				End If
				' Checks OK again against the current selection. The new container node is not
				' selected.
				Call SetOKButton()
			End If
		End If

	End Sub

	''' <summary>
	''' Asks the project to refresh, then rebuilds the tree, which drops the current selection.
	''' </summary>
	Public Sub RefrehContainer()
		Me.m_project.RefreshContainer()
		Me.fillInContainerTree()
	End Sub

	''' <summary>
	''' Adds a folder under the selected node, which must lie inside a container. The name must not
	''' match the text of any child of the selected node exactly, and a folder placed directly under
	''' a container may not take the container's own name.
	''' </summary>
	Public Sub AddFolder()
		Dim newTreeNode As System.Windows.Forms.TreeNode
		Dim currentKNContainer As KNContainer
		Dim strFolderName As String
		Dim currentContainerFolder As KNContainerTreeNode

		If (Not Me.TvwContainers.SelectedNode Is Nothing) Then
			currentKNContainer = Me.GetContainerByNode(Me.TvwContainers.SelectedNode)
			If Not currentKNContainer Is Nothing Then
				strFolderName = Trim(DranoTo.KNInputBox("InputFolderName"))

				If (strFolderName <> "") Then
					If Me.FolderNameExists(strFolderName, Me.TvwContainers.SelectedNode) Then
                        KNMsgBox("FolderNameExistsInContainer")
                    ElseIf TypeOf Me.TvwContainers.SelectedNode.Tag Is KNContainer And strFolderName = currentKNContainer.Name Then
                        KNMsgBox("FolderNameEmpty")
                    Else
						' The parent is the selected folder's ID, or the container's RootID when
						' the container node itself is selected.
						currentContainerFolder = New KNContainerTreeNode
						With currentContainerFolder
                            If TypeOf Me.TvwContainers.SelectedNode.Tag Is KNContainerTreeNode Then
                                .ParentID = CType(Me.TvwContainers.SelectedNode.Tag, KNContainerTreeNode).ID
                            Else
                                .ParentID = currentKNContainer.RootID
                            End If

                            .Name = strFolderName

						End With
						' The tree changes only if the container returns a folder. The returned
						' object, not the local one, becomes the tag, and selecting the new node
						' fires AfterSelect, which runs SetOKButton.
						currentContainerFolder = currentKNContainer.AddTreeNode(currentContainerFolder)
						If Not currentContainerFolder Is Nothing Then
							newTreeNode = Me.TvwContainers.SelectedNode.Nodes.Add(strFolderName)
							newTreeNode.Tag = currentContainerFolder
							newTreeNode.EnsureVisible()
							Me.TvwContainers.SelectedNode = newTreeNode
						End If
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Renames the selected folder or container through g_client. The top node is excluded because
	''' it has no parent. For a container, a NorteVo stub describing its root is built so both cases
	''' go through the same update call.
	''' </summary>
	Private Sub RenameContainerFolder()
        Dim currentKNContainer As KNContainer = Nothing
        If Not (Me.TvwContainers.SelectedNode Is Nothing OrElse Me.TvwContainers.SelectedNode.Tag Is Nothing OrElse Me.TvwContainers.SelectedNode.Parent Is Nothing) Then
            Dim strTitle As String = "InputFolderName"
            Dim strMessage As String = "FolderNameExistsInContainer"
            Dim currentContainerFolder As KNContainerTreeNode
            Dim isFolderNode As Boolean = True
            Dim folderName As String
            Dim newContainerFolder As KNContainerTreeNode

            If TypeOf Me.TvwContainers.SelectedNode.Tag Is KNContainerTreeNode Then
                currentContainerFolder = CType(TvwContainers.SelectedNode.Tag, KNContainerTreeNode)
                If Me.TvwContainers.SelectedNode.Parent Is Nothing Then
                    Exit Sub
                End If
                If TypeOf Me.TvwContainers.SelectedNode.Parent.Tag Is KNContainer Then
                    currentKNContainer = CType(Me.TvwContainers.SelectedNode.Parent.Tag, KNContainer)
                End If
            ElseIf TypeOf Me.TvwContainers.SelectedNode.Tag Is KNContainer Then
                isFolderNode = False
                strTitle = "InputContainerName"
                strMessage = "ContainerNameExists"
                currentKNContainer = CType(Me.TvwContainers.SelectedNode.Tag, KNContainer)
                ' The container root is described with parentID equal to its own ID, the same
                ' self-parent form that GetContainerFolderByNode uses.
                Dim rootNode As New NorteVo.ContainerTreeNode
                rootNode.ID = currentKNContainer.RootID
                rootNode.parentID = rootNode.ID
                rootNode.designNodeID = "0"
                rootNode.name = currentKNContainer.Name

                currentContainerFolder = New KNContainerTreeNode()
                currentContainerFolder.Stub = rootNode
            Else
                Exit Sub
            End If

            folderName = Trim(KNInputBox(strTitle, currentContainerFolder.Name))
            If (folderName <> "") Then
                ' This check compares the name, case-sensitively, against the selected node's
                ' children. The loop below compares it, ignoring case, against the node's
                ' siblings.
                If FolderNameExists(folderName, Me.TvwContainers.SelectedNode) Then
                    KNMsgBox(strMessage)
                    Return
                ElseIf isFolderNode AndAlso (Not currentKNContainer Is Nothing) AndAlso (folderName = currentKNContainer.Name) Then
                    KNMsgBox("FolderNameEmpty")
                    Return
                Else
                    ' The sibling check is skipped when only letter case changes, so renaming
                    ' "docs" to "Docs" is not blocked by the node's own text.
                    If folderName.ToUpper <> currentContainerFolder.Name.ToUpper Then
                        Dim i As Integer
                        For i = 0 To Me.TvwContainers.SelectedNode.Parent.Nodes.Count - 1
                            If Me.TvwContainers.SelectedNode.Parent.Nodes(i).Text.ToUpper = folderName.ToUpper Then
                                'same test as server method renameProjectNode (case insensitive)
                                KNMsgBox(strMessage)
                                Return
                            End If
                        Next
                    End If
                    newContainerFolder = New KNContainerTreeNode
                    ' The existing stub is sent to g_client with only the name replaced.
                    newContainerFolder.Stub = CType(currentContainerFolder.Stub, NorteVo.ContainerTreeNode)
                    newContainerFolder.Name = folderName
                    newContainerFolder = g_client.UpdateContainerTreeNode(newContainerFolder)

                    ' When the update returns Nothing, the tree is left untouched.
                    If Not newContainerFolder Is Nothing Then
                        If TypeOf Me.TvwContainers.SelectedNode.Tag Is KNContainerTreeNode Then
                            Me.TvwContainers.SelectedNode.Tag = newContainerFolder
                            Me.TvwContainers.SelectedNode.Text = newContainerFolder.Name
                        ElseIf TypeOf Me.TvwContainers.SelectedNode.Tag Is KNContainer Then
                            ' For a container, the existing KNContainer tag is kept and only its
                            ' Name is updated.
                            CType(Me.TvwContainers.SelectedNode.Tag, KNContainer).Name = newContainerFolder.Name
                            Me.TvwContainers.SelectedNode.Text = newContainerFolder.Name
                        End If
                    End If
                End If
            End If
        End If

    End Sub

	''' <summary>
	''' Exact, case-sensitive match on the text of the direct children. An exception, such as one
	''' from a Nothing node, gives False.
	''' </summary>
	Private Function FolderNameExists(ByVal in_name As String, ByVal in_node As System.Windows.Forms.TreeNode) As Boolean
		Dim result As Boolean = False
		Dim subnode As System.Windows.Forms.TreeNode
		Try
			For Each subnode In in_node.Nodes
				If subnode.Text = in_name Then
					result = True
					Exit For
				End If
			Next subnode
		Catch ex As Exception

		End Try

		Return result
	End Function

	''' <summary>
	''' Container names never appear in the path. A container node gives "/", and the names of its
	''' folders are joined from there.
	''' </summary>
	Private Function GetContainerPath(ByVal in_Node As System.Windows.Forms.TreeNode) As String
        Dim Parent As System.Windows.Forms.TreeNode
        Dim ParentPath As String

        If ((in_Node Is Nothing) Or (in_Node Is m_ContainersRoot)) Then
            GetContainerPath = ""
            Exit Function
        End If

        Parent = in_Node.Parent

        If Parent Is m_ContainersRoot Then
            GetContainerPath = "/"
        Else
            ParentPath = GetContainerPath(Parent)
            If ParentPath <> "/" Then
                GetContainerPath = ParentPath & "/" & in_Node.Text
            Else
                GetContainerPath = "/" & in_Node.Text
            End If
        End If
    End Function
	''' <summary>
	''' Climbing stops at a node that has no parent, so the top node's string tag is never tested.
	''' Any node outside a container gives Nothing.
	''' </summary>
	Private Function GetContainerByNode(ByRef in_node As System.Windows.Forms.TreeNode) As KNContainer
		Dim currentNode As System.Windows.Forms.TreeNode

		currentNode = in_node
		If currentNode Is Nothing Then
			Return Nothing
		End If

		Do Until currentNode.Parent Is Nothing
			If TypeOf currentNode.Tag Is KNContainer Then
				Return CType(currentNode.Tag, KNContainer)
			Else
				currentNode = currentNode.Parent
			End If
		Loop

		Return Nothing
	End Function
	''' <summary>
	''' Only the node itself is inspected, with no walk up the tree. A container gives a new object
	''' on every call, with both ID and ParentID set to its RootID.
	''' </summary>
	Private Function GetContainerFolderByNode(ByRef in_node As System.Windows.Forms.TreeNode) As KNContainerTreeNode
		Dim knc As KNContainer
		Dim knct As KNContainerTreeNode

		If in_node Is Nothing Then
			Return Nothing
		End If

		If TypeOf in_node.Tag Is KNContainerTreeNode Then
			Return CType(in_node.Tag, KNContainerTreeNode)
		ElseIf TypeOf in_node.Tag Is KNContainer Then
			knc = CType(in_node.Tag, KNContainer)
			knct = New KNContainerTreeNode
			knct.ID = knc.RootID
			knct.ParentID = knc.RootID
			knct.Name = knc.Name
			Return knct
		Else
			Return Nothing
		End If

	End Function

	''' <summary>
	''' Dispatches on the clicked DotNetBar item's Name, so these strings must match the names of
	''' the menu items.
	''' </summary>
	Private Sub DotNetBarManager1_ItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DotNetBarManager1.ItemClick
		Dim barItem As DevComponents.DotNetBar.BaseItem
		Dim itemName As String

		barItem = CType(sender, DevComponents.DotNetBar.BaseItem)
		itemName = barItem.Name

		Select Case itemName
			Case "mnuAddContainer"
				Me.AddContainer()
			Case "mnuAddFolder"
				Me.AddFolder()
			Case "mnuRefresh"
				Me.RefrehContainer()
			Case "mnuRename"
				Me.RenameContainerFolder()
		End Select

	End Sub

    Private Sub TvwContainers_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TvwContainers.AfterSelect
        Me.SetOKButton()
    End Sub
    ''' <summary>
    ''' OK needs both an owning container and a folder object. The top node fails both tests, so OK
    ''' is disabled while it is selected.
    ''' </summary>
    Private Sub SetOKButton()
        If Me.TvwContainers.SelectedNode Is Nothing Then
            Me.cmdOK.Enabled = False
        Else
            Me.cmdOK.Enabled = Not ((Me.KNCContainer Is Nothing) Or (Me.ContainerTreeNode Is Nothing))
        End If
    End Sub
    ''' <summary>
    ''' A right-click selects the node under the pointer and sets which menu items apply. On the top
    ''' node, or any node outside a container, only add-container is enabled. Inside a container,
    ''' add-folder and rename follow the container's CanModify flag. Refresh is always enabled.
    ''' </summary>
    Private Sub TvwContainers_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TvwContainers.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim currentNode As System.Windows.Forms.TreeNode
            currentNode = Me.TvwContainers.GetNodeAt(e.X, e.Y)
            If Not currentNode Is Nothing Then
                Dim currentContainer As KNContainer

                currentContainer = Me.GetContainerByNode(currentNode)
                Me.mnuContainer.SubItems("mnuRefresh").Enabled = True
                If (currentNode.Tag Is Nothing) Or (currentContainer Is Nothing) Then
                    Me.mnuContainer.SubItems("mnuAddContainer").Enabled = True
                    Me.mnuContainer.SubItems("mnuAddFolder").Enabled = False
                    Me.mnuContainer.SubItems("mnuRename").Enabled = False
                Else
                    Me.mnuContainer.SubItems("mnuRename").Enabled = currentContainer.CanModify
                    Me.mnuContainer.SubItems("mnuAddFolder").Enabled = currentContainer.CanModify
                    Me.mnuContainer.SubItems("mnuAddContainer").Enabled = False
                End If
                Me.TvwContainers.SelectedNode = currentNode
            End If
        End If
    End Sub
#End Region

#Region "Tools methods"

    ''' <summary>
    ''' Linear search of the folder list that returns the first entry with a matching ID, or
    ''' Nothing.
    ''' </summary>
    Private Function FindContainerNode(ByVal in_containerID As String, ByVal in_arr As ArrayList) As KNContainerTreeNode
        Dim containerNode As KNContainerTreeNode
        Dim result As KNContainerTreeNode = Nothing
        For Each containerNode In in_arr
            If containerNode.ID = in_containerID Then
                result = containerNode
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Depth-first search below a container or folder node for the folder with the given ID, or for
    ''' a container whose RootID matches. Child tags are cast to KNContainerTreeNode, so the search
    ''' starts at a container node, not at the top node.
    ''' </summary>
    Private Function FindTreeNode(ByVal in_containerNodeID As String, ByVal in_root As System.Windows.Forms.TreeNode) As System.Windows.Forms.TreeNode
        Dim subnode As System.Windows.Forms.TreeNode
        Dim result As System.Windows.Forms.TreeNode
        Dim rootKNC As KNContainer
        Dim rootKNT As KNContainerTreeNode

        If TypeOf in_root.Tag Is KNContainer Then
            rootKNC = CType(in_root.Tag, KNContainer)
            If rootKNC.RootID = in_containerNodeID Then
                'We found the container with an exact cut
                Return in_root
            Else 'in this case since we are in Containers level, fatherhood is affected by server code
                'should always search in subnodes.
            End If
        Else
            rootKNT = CType(in_root.Tag, KNContainerTreeNode)
            If rootKNT.ID = in_containerNodeID Then
                'We found the container with an exact cut
                Return in_root
            End If
        End If
        For Each subnode In in_root.Nodes
            If CType(subnode.Tag, KNContainerTreeNode).ID Is in_containerNodeID Then
                Return subnode
            Else
                result = FindTreeNode(in_containerNodeID, subnode)
                If Not result Is Nothing Then
                    'We found in a child the container with an exact cut
                    Return result
                End If
            End If
        Next subnode
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Click handlers on the individual menu items that run the same actions as the DotNetBar
    ''' dispatcher.
    ''' </summary>
    Private Sub mnuAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddFolder.Click
        Me.AddFolder()

    End Sub

    Private Sub mnuRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRename.Click
        Me.RenameContainerFolder()
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        Me.RefrehContainer()
    End Sub

    Private Sub mnuAddContainer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAddContainer.Click
        Me.AddContainer()
    End Sub
End Class
