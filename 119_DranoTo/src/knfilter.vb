' Defines the filter base class, four concrete analysis filters, and the KNFilters registry of
' user-defined filters. Each concrete FilterWithMaps starts from the current node or the current
' map and gathers related nodes and links. It may widen that set through a client query across the
' selected maps plus the current one, and may run a custom filter's ApplyFilter on the result. It
' then copies the source map's URI, name, knowledge store and root onto the result. Filter is the
' simple entry point: it builds a KNDesignMapFilter with map "SYS0" and the given depth, and
' passes no custom filter. KNFilters loads every file in the Filters folder through
' KNCustomziedFilter.Load.
Option Strict On
Option Explicit On

<CLSCompliant(True)> Public MustInherit Class KNFilter

    ''' <summary>
    ''' Protected so that subclass constructors and KNCustomziedFilter can set the name directly;
    ''' KNFilters.GetFilter matches filters on it.
    ''' </summary>
    Protected m_name As String

    MustOverride ReadOnly Property Direction() As Integer

    MustOverride Function FilterWithMaps(ByVal in_designMap As KNDesignMap, ByVal in_filter As KNDesignMapFilter, ByVal in_beyondCurrentDM As Boolean, ByVal in_customFilter As KNCustomziedFilter) As KNDesignMap


    Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    ''' <summary>
    ''' Restricts the search to map "SYS0" plus, inside FilterWithMaps, the current map's own ID.
    ''' </summary>
    Public Function Filter(ByVal in_designMap As KNDesignMap, ByVal in_depth As Integer, ByVal in_beyondCurrentDM As Boolean) As KNDesignMap
        Dim l_filter As KNDesignMapFilter

        l_filter = New KNDesignMapFilter()
        l_filter.AddMapID("SYS0")
        l_filter.Depth = in_depth
        Return FilterWithMaps(in_designMap, l_filter, in_beyondCurrentDM, Nothing)
    End Function

End Class

Public Class KNFilterAffected
    Inherits KNFilter


    Public Overrides ReadOnly Property Direction() As Integer
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' Requires in_designMap.CurrentNode to be set, because the local step starts from it. The
    ''' node's own Affected method fills the seed collections, and GetAffected then widens them
    ''' across the chosen maps to the filter's depth. Server results are merged in only where no
    ''' node ID or no from/to link pair is already there, so the locally gathered objects win on
    ''' duplicates.
    ''' </summary>
    Public Overrides Function FilterWithMaps(ByVal in_designMap As KNDesignMap, ByVal in_filter As KNDesignMapFilter, ByVal in_beyondCurrentDM As Boolean, ByVal in_customFilter As KNCustomziedFilter) As KNDesignMap
        Dim l_map As KNDesignMap
        Dim l_nodes As KNDesignMapNodes
        Dim l_links As KNDesignMapLinks
        Dim l_node As KNDesignMapNode
        Dim l_otherNode As KNDesignMapNode
        Dim l_link As KNLink

        Dim l_analysis As KNAnalysis
        Dim l_maps As String()

        Dim l_mapsIndex As Integer

        l_map = New KNDesignMap()
        l_nodes = New KNDesignMapNodes()
        l_links = New KNDesignMapLinks()

        l_node = CType(in_designMap.CurrentNode(), KNDesignMapNode)
        l_node.Affected(l_nodes, l_links)

        l_analysis = New KNAnalysis()
        ' ReDim to Count gives Count + 1 slots, and the extra last slot holds the current map's
        ' ID. For example, Maps = {"SYS0"} on a map with ID "M7" gives {"SYS0", "M7"}.
        ReDim l_maps(in_filter.Maps.Count())
        For l_mapsIndex = 0 To in_filter.Maps.Count() - 1
            l_maps(l_mapsIndex) = CStr(in_filter.Maps(l_mapsIndex))
        Next
        l_maps(in_filter.Maps.Count()) = in_designMap.ID

        l_map = l_analysis.GetAffected(l_nodes, in_filter.Depth, l_maps)

        ' The collections are pointed at the result map before the merge, so every node and link
        ' in them, local or from the server, belongs to the returned map.
        l_nodes.DesignMap = l_map
        l_links.DesignMap = l_map

        ' From here on, an error in any statement is ignored and execution moves on to the next
        ' one, so a failing lookup or add does not stop the merge.
        On Error Resume Next
        'add the nodes returned from dm_getAffecting to the KNDesignMapNodes of the current dm
        For Each l_node In l_map.Nodes

            l_otherNode = l_nodes.Item(l_node.ID)
            If (l_otherNode Is Nothing) Then
                l_nodes.Add(l_node)
            End If

        Next
        l_map.Nodes = l_nodes

        'add the links returned from dm_getAffecting to the links of the current dm
        For Each l_link In l_map.Links
            If l_links.Item(l_link.FromNodeID, l_link.ToNodeID) Is Nothing Then
                l_links.Add(l_link)
            End If
        Next
        l_map.Links = l_links

        If in_customFilter IsNot Nothing Then
            'apply advanced criteria
            l_map.AutomaticRoot = in_designMap.AutomaticRoot
            If (in_designMap.CurrentNode IsNot Nothing) Then
                l_map.AutomaticRoot = in_designMap.CurrentNode.ID
            End If

            l_map.ApplyFilter(in_customFilter)
        End If

        ' Identity fields come from the source map, so the result shows under the same URI, name
        ' and knowledge store; the ID is fixed as "KNDB0".
        l_map.URI = in_designMap.URI
        l_map.Name = in_designMap.Name
        l_map.ID = "KNDB0"
        l_map.AutomaticRoot = in_designMap.AutomaticRoot
        If (in_designMap.CurrentNode IsNot Nothing) Then
            l_map.AutomaticRoot = in_designMap.CurrentNode.ID
        End If
        l_map.KnowledgeStoreID = in_designMap.KnowledgeStoreID

        Return l_map

    End Function

    Public Sub New()
        m_name = Startup.GetLocalizedString("strWhomIAffect")
    End Sub
End Class

Public Class KNFilterAffecting
    Inherits KNFilter

    Public Overrides ReadOnly Property Direction() As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Mirrors KNFilterAffected step for step, except that the seed set comes from the current
    ''' node's Affecting method and the wider search uses GetAffecting. Changes to the merge or the
    ''' identity copying usually need to be made in both classes.
    ''' </summary>
    Public Overrides Function FilterWithMaps(ByVal in_designMap As KNDesignMap, ByVal in_filter As KNDesignMapFilter, ByVal in_beyondCurrentDM As Boolean, ByVal in_customFilter As KNCustomziedFilter) As KNDesignMap
        Dim l_map As KNDesignMap
        Dim l_nodes As KNDesignMapNodes
        Dim l_links As KNDesignMapLinks
        Dim l_node As KNDesignMapNode
        Dim l_otherNode As KNDesignMapNode
        Dim l_link As KNLink

        Dim l_analysis As KNAnalysis
        Dim l_maps As String()

        Dim l_mapsIndex As Integer

        l_map = New KNDesignMap()
        l_nodes = New KNDesignMapNodes()
        l_links = New KNDesignMapLinks()

        l_node = CType(in_designMap.CurrentNode(), KNDesignMapNode)
        l_node.Affecting(l_nodes, l_links)

        l_analysis = New KNAnalysis()
        ' One slot more than Maps holds, with the current map's ID appended last.
        ReDim l_maps(in_filter.Maps.Count())
        For l_mapsIndex = 0 To in_filter.Maps.Count() - 1
            l_maps(l_mapsIndex) = CStr(in_filter.Maps(l_mapsIndex))
        Next
        l_maps(in_filter.Maps.Count()) = in_designMap.ID

        l_map = l_analysis.GetAffecting(l_nodes, in_filter.Depth, l_maps)

        l_nodes.DesignMap = l_map
        l_links.DesignMap = l_map

        ' Errors in the merge and finishing steps are ignored statement by statement, as in
        ' KNFilterAffected.
        On Error Resume Next
        'add the nodes returned from dm_getAffecting to the KNDesignMapNodes of the current dm
        For Each l_node In l_map.Nodes

            l_otherNode = l_nodes.Item(l_node.ID)
            If (l_otherNode Is Nothing) Then
                l_nodes.Add(l_node)
            End If

        Next
        l_map.Nodes = l_nodes

        'add the links returned from dm_getAffecting to the links of the current dm
        For Each l_link In l_map.Links
            If l_links.Item(l_link.FromNodeID, l_link.ToNodeID) Is Nothing Then
                l_links.Add(l_link)
            End If
        Next
        l_map.Links = l_links

        If in_customFilter IsNot Nothing Then
            'apply advanced criteria
            l_map.AutomaticRoot = in_designMap.AutomaticRoot
            If (in_designMap.CurrentNode IsNot Nothing) Then
                l_map.AutomaticRoot = in_designMap.CurrentNode.ID
            End If

            l_map.ApplyFilter(in_customFilter)
        End If

        l_map.URI = in_designMap.URI
        l_map.Name = in_designMap.Name
        l_map.ID = "KNDB0"
        l_map.AutomaticRoot = in_designMap.AutomaticRoot
        If (in_designMap.CurrentNode IsNot Nothing) Then
            l_map.AutomaticRoot = in_designMap.CurrentNode.ID
        End If
        l_map.KnowledgeStoreID = in_designMap.KnowledgeStoreID

        Return l_map

    End Function

    Public Sub New()
        m_name = Startup.GetLocalizedString("strWhoAffectsMe")
    End Sub
End Class

Public Class KNFilterClosure
    Inherits KNFilter

    Public Overrides ReadOnly Property Direction() As Integer
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' With a depth of 0 or less, it returns the input map object itself and only makes sure its
    ''' Nodes and Links are not Nothing. Otherwise it copies every node and link of the input map
    ''' into the collections the new map started with. When in_beyondCurrentDM is set, it asks the
    ''' client for the closure of all those node IDs. It then merges the client's nodes and links in
    ''' wherever the ID or the from/to pair is new.
    ''' </summary>
    Public Overrides Function FilterWithMaps(ByVal in_designMap As KNDesignMap, ByVal in_filter As KNDesignMapFilter, ByVal in_beyondCurrentDM As Boolean, ByVal in_customFilter As KNCustomziedFilter) As KNDesignMap
        Dim l_map As KNDesignMap
        Dim l_newMap As KNDesignMap = New KNDesignMap()
        Dim l_newNodes As KNDesignMapNodes = l_newMap.Nodes
        Dim l_newLinks As KNDesignMapLinks = l_newMap.Links
        Dim l_node As KNDesignMapNode
        Dim l_nodeIDs As String()
        Dim l_sourceNodes As KNDesignMapNodes
        Dim l_index As Integer
        Dim l_link As KNLink
        Dim l_selectedMaps As String()
        Dim processedNodes As ArrayList

        If in_filter.Depth <= 0 Then
            l_map = in_designMap
            If in_designMap.Nodes Is Nothing Then
                in_designMap.Nodes = New KNDesignMapNodes()
            End If

            If in_designMap.Links Is Nothing Then
                in_designMap.Links = New KNDesignMapLinks()
            End If
        Else
            l_sourceNodes = in_designMap.Nodes()
            If l_sourceNodes.Count <= 0 Then
                ' With no source nodes, the array gets one empty slot instead of being
                ' zero-length.
                ReDim l_nodeIDs(0)
            Else
                ReDim l_nodeIDs(l_sourceNodes.Count - 1)
            End If

            l_index = 0
            For Each l_node In l_sourceNodes
                l_nodeIDs(l_index) = l_node.ID
                l_newNodes.Add(l_node)
                l_index += 1
            Next

            For Each l_link In in_designMap.Links
                l_newLinks.Add(l_link, False, True)
            Next

            ReDim l_selectedMaps(in_filter.Maps.Count())
            For l_index = 0 To in_filter.Maps.Count() - 1
                l_selectedMaps(l_index) = CStr(in_filter.Maps(l_index))
            Next
            l_selectedMaps(in_filter.Maps.Count()) = in_designMap.ID

            ' The new map gets fresh empty collections, while l_newNodes and l_newLinks keep the
            ' copies of the input. When in_beyondCurrentDM is False, the merge below has nothing
            ' to add and the result holds only the input map's contents.
            l_newMap.Nodes = New KNDesignMapNodes()
            l_newMap.Links = New KNDesignMapLinks()

            If in_beyondCurrentDM Then
                'when closure is chosen from the current dm context menu, don't call dm_getClosure
                l_newMap = Startup.g_client().GetClosure(l_nodeIDs, in_filter.Depth, l_selectedMaps)
            End If

            If Not in_customFilter Is Nothing Then
                l_newMap.AutomaticRoot = in_designMap.AutomaticRoot
                If (in_designMap.CurrentNode IsNot Nothing) Then
                    l_newMap.AutomaticRoot = in_designMap.CurrentNode.ID
                End If

                ' Collects the client-returned instances of nodes that were already in the input
                ' map, and passes them to ApplyFilter with the custom filter.
                processedNodes = New ArrayList()
                For Each l_node In l_newNodes
                    If l_newMap.Nodes(l_node.ID) IsNot Nothing Then
                        processedNodes.Add(l_newMap.Nodes(l_node.ID))
                    End If
                Next

                l_newMap.ApplyFilter(in_customFilter, processedNodes)
            End If

            ' The client map's nodes and links are folded into the copied collections, which then
            ' become the result's collections, so input objects win where IDs match.
            For Each l_node In l_newMap.Nodes
                If l_newNodes(l_node.ID) Is Nothing Then
                    l_newNodes.Add(l_node)
                End If
            Next
            l_newMap.Nodes = l_newNodes

            For Each l_link In l_newMap.Links
                If l_newLinks(l_link.FromNodeID, l_link.ToNodeID) Is Nothing Then
                    l_newLinks.Add(l_link, False, True)
                End If
            Next
            l_newMap.Links = l_newLinks

            l_newMap.URI = in_designMap.URI
            l_newMap.Name = in_designMap.Name
            l_newMap.ID = "KNDB0"
            l_newMap.AutomaticRoot = in_designMap.AutomaticRoot
            If (in_designMap.CurrentNode IsNot Nothing) Then
                l_newMap.AutomaticRoot = in_designMap.CurrentNode.ID
            End If
            l_newMap.KnowledgeStoreID = in_designMap.KnowledgeStoreID

            l_map = l_newMap
        End If

        Return l_map

    End Function

    Public Sub New()
        m_name = Startup.GetLocalizedString("strExpand")
    End Sub
End Class

Public Class KNFilterCriticalPath
    Inherits KNFilter

    Public Overrides ReadOnly Property Direction() As Integer
        Get
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' Starts from the nodes and links that the current node's Critical method gathers. Only a
    ''' depth of exactly 0 returns that set as is. Any other depth asks the client for the closure
    ''' of those node IDs across the selected maps plus the current one; the returned map becomes
    ''' the result and takes the custom filter's criteria when one is given.
    ''' </summary>
    Public Overrides Function FilterWithMaps(ByVal in_designMap As KNDesignMap, ByVal in_filter As KNDesignMapFilter, ByVal in_beyondCurrentDM As Boolean, ByVal in_customFilter As KNCustomziedFilter) As KNDesignMap
        Dim l_map As KNDesignMap
        Dim l_targetNodes As KNDesignMapNodes
        Dim l_newLinks As KNDesignMapLinks
        Dim l_node As KNDesignMapNode
        Dim l_selectedMaps As String()

        Dim l_nodeIDs As String()
        Dim l_index As Integer

        l_map = New KNDesignMap()
        l_targetNodes = New KNDesignMapNodes()
        l_newLinks = New KNDesignMapLinks()

        l_node = CType(in_designMap.CurrentNode(), KNDesignMapNode)
        l_node.Critical(l_targetNodes, l_newLinks)

        If in_filter.Depth = 0 Then
            l_map.Nodes = l_targetNodes
            l_map.Links = l_newLinks
        Else

            ' One slot per critical-path node, filled with that node's ID in enumeration order.
            ReDim l_nodeIDs(l_targetNodes.Count - 1)
            l_index = 0
            For Each l_node In l_targetNodes
                l_nodeIDs(l_index) = l_node.ID
                l_index += 1
            Next

            ReDim l_selectedMaps(in_filter.Maps.Count())
            For l_index = 0 To in_filter.Maps.Count() - 1
                l_selectedMaps(l_index) = CStr(in_filter.Maps(l_index))
            Next
            l_selectedMaps(in_filter.Maps.Count()) = in_designMap.ID

            ' From here on, the result is the client's map; the locally gathered links are not
            ' merged into it.
            l_map = Startup.g_client().GetClosure(l_nodeIDs, in_filter.Depth, l_selectedMaps)

            If in_customFilter IsNot Nothing Then
                l_map.AutomaticRoot = in_designMap.AutomaticRoot
                If (in_designMap.CurrentNode IsNot Nothing) Then
                    l_map.AutomaticRoot = in_designMap.CurrentNode.ID
                End If

                l_map.ApplyFilter(in_customFilter, Nothing)
            End If

            l_targetNodes = l_map.Nodes

        End If

        l_map.URI = in_designMap.URI
        l_map.Name = in_designMap.Name
        l_map.ID = "KNDB0"
        l_map.AutomaticRoot = in_designMap.AutomaticRoot
        If (in_designMap.CurrentNode IsNot Nothing) Then
            l_map.AutomaticRoot = in_designMap.CurrentNode.ID
        End If
        l_map.KnowledgeStoreID = in_designMap.KnowledgeStoreID

        Return l_map

    End Function

    Public Sub New()
        m_name = "CriticalPath"
    End Sub
End Class

''' <summary>
''' Holds the user-defined filters that are loaded from the Filters folder, and adds and removes
''' them; it is reached through Startup.g_filters().
''' </summary>
Public Class KNFilters
    Private m_types As New ArrayList

    Public ReadOnly Property Filters() As ArrayList
        Get
            Return m_types
        End Get
    End Property

    ''' <summary>
    ''' Linear search that returns the first filter whose Name matches exactly, or Nothing;
    ''' GetNewName depends on that Nothing to know a name is free.
    ''' </summary>
    Public Function GetFilter(ByVal in_name As String) As KNFilter
        Dim l_type As KNFilter

        For Each l_type In m_types
            If l_type.Name = in_name Then
                Return l_type
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the filter to memory only; Refresh drops it unless Save has already written it to the
    ''' folder.
    ''' </summary>
    Public Sub AddCustomFilter(ByVal in_filter As KNCustomziedFilter)
        m_types.Add(in_filter)
    End Sub

    ''' <summary>
    ''' Removes the filter from the list and deletes the file named after it; a failed delete is
    ''' ignored, so the file may still be loaded by the next Refresh.
    ''' </summary>
    Public Sub Remove(ByVal in_filter As KNCustomziedFilter)
        m_types.Remove(in_filter)
        Try
            System.IO.File.Delete(KNSystem.GetEvsatorPath() + "\Filters\" + in_filter.Name())
        Catch l_exc As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates the Filters folder if needed, so that Refresh and Save always have a folder to use.
    ''' </summary>
    Public Sub New()
        If Not System.IO.Directory.Exists(KNSystem.GetEvsatorPath() + "\Filters") Then
            System.IO.Directory.CreateDirectory(KNSystem.GetEvsatorPath() + "\Filters")
        End If

        Refresh()

    End Sub

    ''' <summary>
    ''' Rebuilds the list from disk: it clears the list and tries Load on every file in the folder,
    ''' whatever its extension. Files that Load cannot read return Nothing and are left out.
    ''' </summary>
    Public Sub Refresh()
        Dim l_files As String()
        Dim l_file As String
        Dim l_filter As KNCustomziedFilter

        m_types.Clear()
        l_files = System.IO.Directory.GetFiles(KNSystem.GetEvsatorPath() + "\Filters")
        For Each l_file In l_files
            l_filter = KNCustomziedFilter.Load(l_file)
            If (l_filter IsNot Nothing) Then
                m_types.Add(l_filter)
            End If
        Next
    End Sub

End Class
