' Implements KNContainer for a container whose folders and nodes are held by the connected client
' g_client, scoped to the project given through SetProject and to a path built from the container
' name. Every client call is guarded by g_client.IsConnected; when disconnected, reads return
' empty lists and add or update return Nothing. Array results are walked with UBound inside Try
' blocks, so a Nothing array yields an empty list or False rather than an error. Removal checks
' design-map use and folder membership before asking the client, then drops the node from the
' project once no folder still holds it.
Imports DranoTo.NorteVo
Friend Class KNBuiltInContainer
    Implements KNContainer

    ''' <summary>
    ''' Joined after a leading slash to form the client path for folder queries, e.g. "Lib" gives
    ''' "/Lib".
    ''' </summary>
    Private m_containerName As String
    Private m_project As KNProject
    Private m_RootId As String

    Private Function KNContainer_AddTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As KNContainerTreeNode Implements KNContainer.AddTreeNode
        If g_client.IsConnected Then
            Dim oContainerTreeNode As KNContainerTreeNode = Nothing
            ' Only tree nodes linked to a design node are checked for duplicates; if that design
            ' node already sits under the same parent, the existing tree node is returned and
            ' nothing new is added.
            If in_containerTreeNode.DesignNodeID <> "" Then
                oContainerTreeNode = GetNodeInFolder(in_containerTreeNode.DesignNodeID, in_containerTreeNode.ParentID)

            End If

            If (oContainerTreeNode Is Nothing) Then
                Return g_client.AddContainerTreeNode(in_containerTreeNode)
            Else
                Return oContainerTreeNode
            End If

        Else
            Return Nothing
        End If

    End Function

    Private ReadOnly Property KNContainer_CanModify() As Boolean Implements KNContainer.CanModify
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property KNContainer_CanSearch() As Boolean Implements KNContainer.CanSearch
        Get
            Return False
        End Get
    End Property

    Private Function KNContainer_GetFolderTree() As System.Collections.ArrayList Implements KNContainer.GetFolderTree
        Dim treeNodes As ArrayList = New ArrayList
        Dim folderArray() As KNContainerTreeNode

        If (g_client.IsConnected) Then
            ' m_project must have been set through SetProject before this runs, since its ID
            ' scopes the query.
            Dim projID = m_project.ID
            Dim containerName = "/" + m_containerName
            folderArray = g_client.GetContainerFolders(projID, containerName)

            Try
                Dim i As Integer
                ' If the client returned Nothing, UBound throws and the catch leaves the list
                ' empty.
                For i = 0 To UBound(folderArray)
                    ' only add top level folders
                    If (folderArray(i).DesignNodeID = "") Then 'top level folders
                        treeNodes.Add(folderArray(i))
                    End If
                Next i
            Catch ex As Exception
                'Ignore exception
            End Try
        End If
        Return treeNodes
    End Function

    Private Function KNContainer_GetNodes(ByVal in_path As String, ByVal in_containerTreeNodeID As String) As System.Collections.ArrayList Implements KNContainer.GetNodes
        Dim treeNodes As ArrayList = New ArrayList
        Dim nodeArray() As KNContainerTreeNode

        If (g_client.IsConnected) Then
            Dim projID = m_project.ID
            ' in_path is appended as given, so with name "Lib" and path "/Sub" the request is for
            ' "/Lib/Sub".
            Dim containerName = "/" + m_containerName + in_path
            nodeArray = g_client.GetFolderContent(projID, containerName)

            Try
                Dim i As Integer
                For i = 0 To UBound(nodeArray)
                    treeNodes.Add(nodeArray(i))
                Next i
            Catch ex As Exception
                'Ignore exception
            End Try
        End If
        Return treeNodes
    End Function

    Private Function KNContainer_QueryNodes() As System.Collections.ArrayList Implements KNContainer.QueryNodes
        ' CanSearch reports False for this container; the caller still gets an empty list rather
        ' than Nothing.
        KNMsgBox("NotSupproted")
        Return New ArrayList
    End Function

    Private Function KNContainer_RemoveTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As Boolean Implements KNContainer.RemoveTreeNode
        Dim bResult As Boolean = False


        ' The design node comes from the shared node cache; if it is not found,
        ' CanCleanUpLinkedNode fails, nothing is removed and False is returned.
        Dim oNode As KNNode = Startup.g_nodeCache.GetNode(in_containerTreeNode.DesignNodeID, False, False)
        If CanCleanUpLinkedNode(oNode) Then
            If g_client.IsConnected Then
                ' Removal goes ahead when the node is in no design map, or when at least two
                ' folders hold it, so one folder entry can go while another remains.
                If (Not InDesignMap(oNode)) Or (InMoreThanOneContainer(oNode)) Then

                    bResult = g_client().RemoveContainerTreeNode(in_containerTreeNode)


                    If bResult Then
                        ' Runs only after the client reports success, so the project copy is
                        ' dropped only once the folder entry is gone.
                        CleanupLinkedNode(oNode)
                    End If
                Else
                    KNMsgBox("UsedByDesignMap")
                End If
            End If
        End If


        Return bResult
    End Function

    Private Sub KNContainer_SetProject(ByRef in_proj As KNProject) Implements KNContainer.SetProject
        m_project = in_proj
    End Sub



    Private Function KNContainer_UpdateTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As KNContainerTreeNode Implements KNContainer.UpdateTreeNode
        If g_client.IsConnected Then
            Return g_client.UpdateContainerTreeNode(in_containerTreeNode)
        Else
            Return Nothing
        End If
    End Function

    Private Sub CleanupLinkedNode(ByRef in_node As KNNode)
        If Not in_node Is Nothing Then
            ' The node leaves the project only when no container folder still references it; if
            ' the folder lookup returns Nothing, InContainer gives False and the node is removed.
            If (Not InContainer(in_node.ID)) Then
                'RemoveNodeFromProject from KNProject
                m_project.RemoveNode(in_node)


            End If
        End If

    End Sub
    Private Function CanCleanUpLinkedNode(ByVal in_node As KNNode) As Boolean
        If in_node Is Nothing Then
            Return False
        Else
            Return True

        End If
    End Function

    Private Function InContainer(ByRef in_nodeID As String) As Boolean
        Dim result As Boolean = False
        Dim treeNodes() As KNContainerTreeNode

        treeNodes = g_client.GetContainerFoldersForNode(in_nodeID)

        Try
            ' UBound is -1 for an empty array, so one or more entries gives True; a Nothing array
            ' throws and leaves False.
            result = (UBound(treeNodes) >= 0)
        Catch ex As Exception
            'Ignore exception
        End Try

        Return result
    End Function

    Private Function InMoreThanOneContainer(ByRef in_node As KNNode) As Boolean
        Dim result As Boolean = False
        Dim treeNodes() As KNContainerTreeNode

        treeNodes = g_client.GetContainerFoldersForNode(in_node.ID)

        Try
            ' UBound of 1 or more means at least two folders hold the node; a Nothing array leaves
            ' False.
            result = (UBound(treeNodes) >= 1)
        Catch ex As Exception
            'Ignore exception
        End Try
        Return result
    End Function
    Private Function GetNodeInFolder(ByVal in_nodeID As String, ByVal in_folderID As String) As KNContainerTreeNode
        Dim treeNodes() As KNContainerTreeNode
        Dim result As KNContainerTreeNode = Nothing
        Try
            treeNodes = g_client.GetContainerFoldersForNode(in_nodeID)
            Dim i As Integer
            ' Returns the first folder entry whose parent matches in_folderID, or Nothing when
            ' none match or the lookup throws.
            For i = 0 To UBound(treeNodes)
                If treeNodes(i).ParentID = in_folderID Then
                    result = treeNodes(i)
                    Exit For
                End If
            Next i
        Catch ex As Exception
            'Ignore exception
        End Try

        Return result
    End Function

    Private Function InDesignMap(ByRef in_node As KNNode) As Boolean
        Dim result As Boolean = False

        If Not in_node Is Nothing Then
            Dim treeNodes() As KNDesignMap

            treeNodes = g_client.GetDesignMapsForNode(in_node.ID, False)
            Try
                ' Two or more maps always count as use; with exactly one, it counts only if it is
                ' not the map that owns the node. An empty array makes treeNodes(0) throw, so the
                ' catch leaves False.
                If (UBound(treeNodes) > 0) Then
                    result = True
                ElseIf treeNodes(0).ID <> in_node.OwnerID Then
                    'If the node is used by any design map, return true
                    result = True
                End If
            Catch ex As Exception
                'Ignore exception
            End Try

        End If
        Return result
    End Function


    Private Property KNContainer_Name() As String Implements KNContainer.Name
        Get
            Return m_containerName
        End Get
        Set(ByVal value As String)
            m_containerName = value
        End Set
    End Property

    Private Property KNContainer_RootID() As String Implements KNContainer.RootID
        Get
            Return m_RootId
        End Get
        Set(ByVal value As String)
            m_RootId = value
        End Set
    End Property

End Class
