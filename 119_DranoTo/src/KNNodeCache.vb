''' <summary>
''' Keeps an in-memory cache of KNNode objects keyed by node ID, fills it from `g_client` on a miss
''' or forced refresh, and raises `NodeUpdated` when a newer stub replaces a cached one. `GetNode`,
''' `GetNodes` and `CommitNode` all pass through `FetchNodeFromServer` and `UpdateNodeStub`, which
''' store new nodes and update existing node objects in place. A one-second timer counts ticks in
''' `m_passedSecond`. Once the count passes `m_interval`, `Update` asks the server for newer
''' versions of the nodes given to `SetNodeWatch`. Polling only runs after `SetNodeWatch` has
''' enabled the timer with a non-empty collection and a positive interval.
''' </summary>
Public Class KNNodeCache
    ''' <summary>
    ''' Maps node ID to KNNode. An entry set to Nothing reads back as Nothing, so it is treated as a
    ''' cache miss.
    ''' </summary>
    Private m_nodes As Hashtable
    Private m_monitoredNode As KNDesignMapNodes
    Private m_interval As Integer
    Private WithEvents m_timer As Timer
    Public Event NodeUpdated(ByVal in_nodeID As String)
    ''' <summary>
    ''' Ticks counted since the last poll. `Update` resets it to 0, and `SetNodeWatch` and
    ''' `CheckNow` set it to `m_interval - 2` so that a poll comes soon.
    ''' </summary>
    Private m_passedSecond As Integer
    ''' <summary>
    ''' Emptying the monitored collection also stops timer polling, since the tick handler returns
    ''' on a count of 0, until `SetNodeWatch` is called again.
    ''' </summary>
    Public Sub ClearCache()
        m_nodes.Clear()
        m_monitoredNode.Clear()
    End Sub

    ''' <summary>
    ''' The key stays but its value becomes Nothing, so the next `GetNode` or `GetNodes` for this ID
    ''' goes to the server.
    ''' </summary>
    Public Sub ClearCache(ByVal id As String)
        m_nodes(id) = Nothing
    End Sub
    Public Sub ClearCache(ByVal in_arr As ArrayList)
        For Each knd As KNNode In in_arr
            m_nodes(knd.ID) = Nothing
        Next

    End Sub
    ''' <summary>
    ''' Counted in timer ticks of one second each. A value of 0 or less makes the tick handler skip
    ''' polling.
    ''' </summary>
    Public Property PollingInterval() As Integer
        Get
            Return m_interval
        End Get
        Set(ByVal value As Integer)
            m_interval = value
        End Set
    End Property


    ''' <summary>
    ''' With `in_refresh` the cache is bypassed. On a miss or refresh the node comes from the
    ''' server, and it is returned only when exactly one node comes back; otherwise the result is
    ''' Nothing.
    ''' </summary>
    Public Function GetNode(ByVal in_ID As String, ByVal in_commitedOnly As Boolean, Optional ByVal in_refresh As Boolean = False) As KNNode
        Dim knd As KNNode
        Dim ids(1) As String
        If in_refresh = True Then
            knd = Nothing
        Else
            knd = m_nodes(in_ID)
        End If
        If knd Is Nothing Then
            ids(0) = in_ID
            Dim arr As ArrayList = FetchNodeFromServer(ids, in_commitedOnly, in_refresh)
            If (Not arr Is Nothing) AndAlso (arr.Count = 1) Then Return CType(arr(0), KNNode)

        End If
        Return knd
    End Function
    ''' <summary>
    ''' Result order is cached nodes first, in input order, then fetched nodes in the server's
    ''' order. For ids A,B,C with only B cached, the list is B followed by whatever the server
    ''' returns for A and C.
    ''' </summary>
    Public Function GetNodes(ByVal in_ids() As String, ByVal in_commitedOnly As Boolean, ByVal forceFetch As Boolean) As ArrayList
        Dim arrLocal As ArrayList
        Dim arrRemote As ArrayList
        Dim arrFetchID As New ArrayList
        arrLocal = New ArrayList
        Dim i As Integer
        For i = 0 To UBound(in_ids)
            If forceFetch OrElse (m_nodes(in_ids(i)) Is Nothing) Then
                arrFetchID.Add(in_ids(i))
            Else
                arrLocal.Add(m_nodes(in_ids(i)))
            End If
        Next
        ' With nothing to fetch this declares an empty array, and the server call below is
        ' skipped.
        Dim ids(arrFetchID.Count - 1) As String
        i = 0
        Dim idName As String
        For Each idName In arrFetchID
            ids(i) = idName
            i += 1
        Next
        If arrFetchID.Count > 0 Then
            arrRemote = FetchNodeFromServer(ids, in_commitedOnly, forceFetch)
            For i = 0 To arrRemote.Count - 1
                arrLocal.Add(arrRemote(i))
            Next
        End If
        Return arrLocal
    End Function
    Public Function GetNodes(ByVal in_dmNodes As KNDesignMapNodes, ByVal in_commitedOnly As Boolean, ByVal forceFetch As Boolean) As ArrayList
        Dim ids(in_dmNodes.Count - 1) As String
        Dim i As Integer
        For i = 0 To in_dmNodes.Count - 1
            ids(i) = in_dmNodes(i).ID
        Next
        Return GetNodes(ids, in_commitedOnly, forceFetch)
    End Function
    ''' <summary>
    ''' `in_commitedOnly` chooses between the active (committed) and the latest node versions. Each
    ''' stub goes through `UpdateNodeStub`, which already stores the node in `m_nodes`. The
    ''' following `UpdateNode` therefore compares the node with itself and raises no further event.
    ''' </summary>
    Private Function FetchNodeFromServer(ByVal in_ids() As String, ByVal in_commitedOnly As Boolean, Optional ByVal in_refresh As Boolean = False) As ArrayList
        Dim stubs() As NorteVo.DesignMapNode
        Dim rv As New ArrayList
        If in_commitedOnly Then
            stubs = g_client.GetActiveNodes(in_ids)
        Else
            stubs = g_client.GetLatestNodes(in_ids)
        End If
        ' A failure while converting stubs is passed on to the caller, so no partial list is returned.
        ' Errors from the server calls above are not caught here.
        Try
            If stubs IsNot Nothing Then
                For i As Integer = 0 To UBound(stubs)
                    Dim node As KNNode = UpdateNodeStub(stubs(i), in_refresh)
                    rv.Add(node)
                    UpdateNode(node)
                Next i
            End If
        Catch ex As Exception
            Throw
        End Try
        Return rv
    End Function
    ''' <summary>
    ''' Replaces the cached entry and raises `NodeUpdated` when either revision number grew compared
    ''' with the previous entry. No value is assigned as the function result.
    ''' </summary>
    Public Function UpdateNode(ByVal in_node As KNNode) As KNNode
        Dim preNode As KNNode = m_nodes(in_node.ID)
        m_nodes(in_node.ID) = in_node
        If (in_node.CurrentRevision > preNode.CurrentRevision) Or (in_node.LatestRevision > preNode.LatestRevision) Then
            RaiseEvent NodeUpdated(in_node.ID)
        End If
    End Function

    ''' <summary>
    ''' Clearing the entry first makes the following `GetNode` fetch the committed version from the
    ''' server instead of returning the cached one.
    ''' </summary>
    Public Function CommitNode(ByVal in_nodeID As String) As KNNode
        g_client.CommitNode(in_nodeID)
        m_nodes(in_nodeID) = Nothing
        Return GetNode(in_nodeID, True)
    End Function
    ''' <summary>
    ''' Starting at `m_interval - 2`, the counter passes `m_interval` on the fourth tick, so the
    ''' first poll comes about four seconds after this call.
    ''' </summary>
    Public Sub SetNodeWatch(ByVal in_nodeCollection As KNDesignMapNodes)
        m_monitoredNode = in_nodeCollection
        m_passedSecond = m_interval - 2
        m_timer.Enabled = True
    End Sub
    Public Sub AddNode(ByVal in_knnode As KNNode)
        m_nodes(in_knnode.ID) = in_knnode
    End Sub

    Public Sub CheckNow()
        m_passedSecond = m_interval - 2
    End Sub
    Public Sub NotifyNodeUpdate(ByVal in_nodeID As String)
        RaiseEvent NodeUpdated(in_nodeID)
    End Sub
    ''' <summary>
    ''' Updates an existing KNNode in place by swapping its stub, so any code holding that object
    ''' sees the new data. A node not yet cached is created and stored without raising an event.
    ''' </summary>
    Private Function UpdateNodeStub(ByRef in_nodeStub As NorteVo.DesignMapNode, Optional ByVal in_refresh As Boolean = False) As KNNode
        Dim knd As KNNode = m_nodes(in_nodeStub.ID)
        If knd Is Nothing Then
            knd = New KNNode
            knd.Stub = in_nodeStub
            m_nodes(in_nodeStub.ID) = knd
        Else
            ' The stub is replaced when a refresh is forced, when either revision on the server is
            ' newer, or when the owner differs.
            If (in_refresh OrElse (knd.CurrentRevision < in_nodeStub.currentRevision)) _
            Or (knd.LatestRevision < in_nodeStub.latestRevision) _
            Or knd.OwnerID <> in_nodeStub.ownerID _
            Then
                knd.Stub = in_nodeStub
                RaiseEvent NodeUpdated(in_nodeStub.ID)

            End If
        End If

        Return knd
    End Function
    Public Sub New()
        m_nodes = New Hashtable
        m_monitoredNode = New KNDesignMapNodes
        m_timer = New Timer
        m_timer.Interval = 1000 ' one second
        m_passedSecond = 0
        ' Multiplied by 60 because the timer ticks once a second.
        m_interval = g_system.PollingInterval * 60
        m_timer.Enabled = False


    End Sub

    ''' <summary>
    ''' After a poll the counter is 0 and then increments to 1, so the next poll comes when it
    ''' reaches `m_interval + 1`. With `m_interval` = 300, polls are 301 ticks apart.
    ''' </summary>
    Private Sub m_timer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles m_timer.Tick
        If m_interval <= 0 Then Return
        If m_monitoredNode Is Nothing Then Return
        If m_monitoredNode.Count = 0 Then Return

        If m_passedSecond > m_interval Then
            Update()
        End If
        m_passedSecond += 1
    End Sub
    ''' <summary>
    ''' The counter is reset before the server call, so a failing call still waits a full period.
    ''' Any exception is swallowed, leaving the cache unchanged from that point on.
    ''' </summary>
    Public Sub Update()
        If m_monitoredNode Is Nothing Then Return
        If m_monitoredNode.Count = 0 Then Return
        Try

            Dim i As Integer = 0
            Dim stubs() As NorteVo.DesignMapNode
            m_passedSecond = 0
            stubs = g_client.GetNewerNodes(m_monitoredNode)
            For i = 0 To UBound(stubs)
                UpdateNodeStub(stubs(i))
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
