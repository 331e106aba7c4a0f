''' <summary> Class representing a KNDesignMapNodeTree </summary> <remarks></remarks>
<CLSCompliantAttribute(True)> _
Public Class KNDesignMapNodeTree
    Implements KNContainer

    ''' <summary>
    ''' Flat list of KNContainerTreeNode objects; the hierarchy exists only through each node's
    ''' ParentID, which holds the parent's ID string.
    ''' </summary>
    Private m_nodes As ArrayList
    Private m_name As String
    ''' <summary>
    ''' Reported through CanModify and kept by Load and Save; the methods here do not check it
    ''' before adding or removing nodes.
    ''' </summary>
    Private m_canModify As Boolean

    ''' <summary>
    ''' Adds the node only when HasID finds no node with the same parent and the same design node
    ''' ID, or the same name for stored nodes without one. Otherwise the existing node is returned
    ''' and the argument is not stored, so callers should use the return value.
    ''' </summary>
    Public Function AddTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As KNContainerTreeNode Implements KNContainer.AddTreeNode
        Dim existNode As KNContainerTreeNode

        existNode = HasID(in_containerTreeNode.ParentID, in_containerTreeNode.DesignNodeID, in_containerTreeNode.Name)
        If existNode Is Nothing Then
            ' The ID is set before the node enters the list, and children later refer to their
            ' parent by this value.
            in_containerTreeNode.ID = TreeNodeID(in_containerTreeNode)
            m_nodes.Add(in_containerTreeNode)
            AddTreeNode = in_containerTreeNode
        Else
            AddTreeNode = existNode
        End If
    End Function

    ''' <summary>
    ''' A root node takes its DesignNodeID, or its Name when that is empty or Nothing; a child joins
    ''' the parent ID and DesignNodeID with a dot. Example: ParentID "others" and DesignNodeID "N7"
    ''' give "others.N7"; ParentID "", no DesignNodeID and Name "others" give "others".
    ''' </summary>
    Private Shared Function TreeNodeID(ByVal in_containerTreeNode As KNContainerTreeNode) As String
        If in_containerTreeNode.ParentID = "" Then
            If in_containerTreeNode.DesignNodeID <> "" Then
                Return in_containerTreeNode.DesignNodeID
            Else
                Return in_containerTreeNode.Name
            End If
        Else
            Return in_containerTreeNode.ParentID & "." & in_containerTreeNode.DesignNodeID
        End If
    End Function

    ''' <summary>
    ''' A stored node matches on its DesignNodeID when it has one and on its Name when that is
    ''' Nothing, and in both cases its ParentID must match. The first match in list order wins. VB
    ''' string equality treats Nothing and "" alike, so a Nothing parent matches a root node.
    ''' </summary>
    Public Function HasID(ByVal in_parentID As String, ByVal in_id As String, ByVal in_name As String) As KNContainerTreeNode
        Dim treeNode As KNContainerTreeNode
        For Each treeNode In m_nodes
            If (((treeNode.DesignNodeID Is Nothing) And (treeNode.Name = in_name)) Or _
                ((treeNode.DesignNodeID IsNot Nothing) And (treeNode.DesignNodeID = in_id))) And _
                treeNode.ParentID = in_parentID Then
                HasID = treeNode
                Exit Function
            End If
        Next
        HasID = Nothing
    End Function

    Public ReadOnly Property CanModify() As Boolean Implements KNContainer.CanModify
        Get
            Return m_canModify
        End Get
    End Property
    Public ReadOnly Property CanSearch() As Boolean Implements KNContainer.CanSearch
        Get
            CanSearch = True
        End Get
    End Property
    ''' <summary>
    ''' Returns the internal list itself, so any change the caller makes alters this tree directly;
    ''' QueryNodes does the same.
    ''' </summary>
    Public Function GetFolderTree() As ArrayList Implements KNContainer.GetFolderTree
        Return m_nodes
    End Function

    ''' <summary>
    ''' Collects the direct children whose ParentID equals either the given node ID or the given
    ''' path, so a caller can pass whichever form it has.
    ''' </summary>
    Public Function GetNodes(ByVal in_path As String, ByVal in_containerTreeNodeID As String) As ArrayList Implements KNContainer.GetNodes
        Dim ctn As KNContainerTreeNode
        Dim addNodes As New ArrayList

        For Each ctn In m_nodes
            If ctn.ParentID = in_containerTreeNodeID Or ctn.ParentID = in_path Then
                addNodes.Add(ctn)
            End If
        Next
        GetNodes = addNodes
    End Function

    Public Property Name() As String Implements KNContainer.Name
        Get
            Name = m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Function QueryNodes() As ArrayList Implements KNContainer.QueryNodes
        Return m_nodes
    End Function

    ''' <summary>
    ''' Uses the same matching as HasID, so the argument need not be the stored instance. Only the
    ''' first match is removed, and nodes whose ParentID points at it stay in the list.
    ''' </summary>
    Public Function RemoveTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As Boolean Implements KNContainer.RemoveTreeNode
        Dim existNode As KNContainerTreeNode

        existNode = Me.HasID(in_containerTreeNode.ParentID, in_containerTreeNode.DesignNodeID, in_containerTreeNode.Name)
        If Not existNode Is Nothing Then
            m_nodes.Remove(existNode)
            Return True
        End If
        ' Returns True only when a node was removed.
        Return False
    End Function

    ''' <summary>
    ''' The root ID is fixed, and the setter ignores any assigned value.
    ''' </summary>
    Public Property RootID() As String Implements KNContainer.RootID
        Get
            Return "DesignMapNodeTree"
        End Get
        Set(ByVal Value As String)
            'No Action
        End Set
    End Property

    Public Sub SetProject(ByRef in_proj As KNProject) Implements KNContainer.SetProject
        'No Action
    End Sub

    ''' <summary>
    ''' Finds the stored node by its current ID, copies the parent, design node ID and name from the
    ''' argument, and recomputes the ID with TreeNodeID. Nodes whose ParentID held the old ID are
    ''' not changed.
    ''' </summary>
    Public Function UpdateTreeNode(ByVal in_node As KNContainerTreeNode) As KNContainerTreeNode Implements KNContainer.UpdateTreeNode
        Dim theNode As KNContainerTreeNode = Nothing
        For Each theNode In m_nodes
            If theNode.ID = in_node.ID Then
                theNode.ParentID = in_node.ParentID
                theNode.ID = TreeNodeID(in_node)
                theNode.DesignNodeID = in_node.DesignNodeID
                theNode.Name = in_node.Name
                Exit For
            End If
        Next
        Return theNode
    End Function

    ''' <summary>
    ''' Expects the reader to be on a designMapNodeTree element; any other name returns False with
    ''' the list already cleared. An exception also returns False, possibly with some nodes loaded.
    ''' </summary>
    Public Function Load(ByVal in_xmlReader As System.Xml.XmlTextReader) As Boolean
        Try
            m_nodes.Clear()
            If in_xmlReader.Name = "designMapNodeTree" Then
                m_name = in_xmlReader.GetAttribute("name")
                ' CBool accepts the "True" or "False" text that Save writes with CStr.
                m_canModify = CBool(in_xmlReader.GetAttribute("canModify"))

                ' IsEmptyElement must be read before ReadStartElement moves the reader; an empty
                ' element has no end tag, so the loop and ReadEndElement are both skipped.
                Dim isEmpty As Boolean = in_xmlReader.IsEmptyElement
                in_xmlReader.ReadStartElement()
                ' Each pass relies on KNContainerTreeNode.Load moving the reader past its own
                ' element; the loop stops at the first sibling with another name.
                Do While Not isEmpty And Not in_xmlReader.EOF And in_xmlReader.Name = "designMapTreeNode"
                    Dim node As New KNContainerTreeNode
                    node.Load(in_xmlReader)
                    m_nodes.Add(node)
                Loop
                If Not isEmpty Then in_xmlReader.ReadEndElement()

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the layout that Load reads: the name and canModify attributes, then each node's
    ''' element in list order. Any exception returns False and may leave the writer inside an open
    ''' element.
    ''' </summary>
    Public Function Save(ByVal in_xmlWriter As System.Xml.XmlWriter) As Boolean
        Try
            in_xmlWriter.WriteStartElement("designMapNodeTree")
            in_xmlWriter.WriteAttributeString("name", m_name)
            in_xmlWriter.WriteAttributeString("canModify", CStr(m_canModify))

            Dim theNode As KNContainerTreeNode
            For Each theNode In m_nodes
                theNode.Save(in_xmlWriter)
            Next
            in_xmlWriter.WriteEndElement()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Puts each design map node that no tree node refers to by DesignNodeID under a root folder
    ''' named "others"; by default only node groups are considered. In groups-only mode, a group is
    ''' added only when the map also has a node with the group's ID, and that node's text supplies
    ''' the label.
    ''' </summary>
    Public Sub AddOtherNodes(ByVal in_dm As KNDesignMap, Optional ByVal in_groupsOnly As Boolean = True)
        Dim bHas As Boolean = False
        Dim dmNode As KNDesignMapNode
        Dim dmNodeGroup As KNDesignMapNodeGroup

        If in_groupsOnly = True Then
            For Each dmNodeGroup In in_dm.NodeGroups
                If Not HasNode(dmNodeGroup.ID) Then
                    If in_dm.Nodes(dmNodeGroup.ID) IsNot Nothing Then
                        ' Others folder creation
                        If Not bHas Then
                            Dim treeNode_others As New KNContainerTreeNode
                            treeNode_others.ParentID = ""
                            treeNode_others.Name = "others"
                            ' This runs before each added node; AddTreeNode returns an existing
                            ' matching node instead of adding another.
                            AddTreeNode(treeNode_others)
                        End If

                        Dim treeNode As New KNContainerTreeNode
                        ' A root folder without a DesignNodeID gets its name as its ID from
                        ' TreeNodeID, so "others" here points at that folder.
                        treeNode.ParentID = "others"
                        If in_dm.Nodes(dmNodeGroup.ID).KNNode IsNot Nothing Then
                            treeNode.Name = in_dm.Nodes(dmNodeGroup.ID).KNNode.ShortText
                        Else
                            treeNode.Name = dmNodeGroup.ID
                        End If
                        treeNode.DesignNodeID = dmNodeGroup.ID
                        treeNode.Visible = True
                        Me.AddTreeNode(treeNode)
                    End If
                End If
            Next
        Else
            For Each dmNode In in_dm.Nodes
                If Not HasNode(dmNode.ID) Then
                    ' Others folder creation
                    If Not bHas Then
                        Dim treeNode_others As New KNContainerTreeNode
                        treeNode_others.ParentID = ""
                        treeNode_others.Name = "others"
                        AddTreeNode(treeNode_others)
                    End If

                    Dim treeNode As New KNContainerTreeNode
                    treeNode.ParentID = "others"
                    If dmNode.KNNode IsNot Nothing Then
                        treeNode.Name = dmNode.KNNode.ShortText
                    Else
                        treeNode.Name = dmNode.ID
                    End If
                    treeNode.DesignNodeID = dmNode.ID
                    treeNode.Visible = True
                    Me.AddTreeNode(treeNode)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Searches the whole tree regardless of parent, so a design node already placed in any folder
    ''' is not added again.
    ''' </summary>
    Private Function HasNode(ByVal in_nodeID As String) As Boolean
        Dim nt As KNContainerTreeNode

        For Each nt In m_nodes
            If nt.DesignNodeID = in_nodeID Then
                HasNode = True
                Exit Function
            End If
        Next
        HasNode = False
    End Function

    ''' <summary>
    ''' Both constructors create the node list, and every method here assumes it is not Nothing.
    ''' </summary>
    Public Sub New(ByVal in_name As String, ByVal in_canModify As Boolean)
        m_name = in_name
        m_canModify = in_canModify

        m_nodes = New ArrayList
    End Sub
    Public Sub New()
        m_nodes = New ArrayList
    End Sub

End Class
