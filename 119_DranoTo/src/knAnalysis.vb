' Wraps the client's affected and affecting queries: the node collection is turned into an array
' of node IDs, and the depth and map IDs are passed through to Startup.g_client() unchanged.
Option Strict On
Option Explicit On

Public Class KNAnalysis

    Public Sub New()

    End Sub

    Public Function GetAffected(ByVal in_nodes As KNDesignMapNodes, ByVal in_depth As Integer, ByVal in_maps As String()) As KNDesignMap
        Return Startup.g_client().GetAffected(GetNodeIDs(in_nodes), in_depth, in_maps)
    End Function

    Public Function GetAffecting(ByVal in_nodes As KNDesignMapNodes, ByVal in_depth As Integer, ByVal in_maps As String()) As KNDesignMap
        Return Startup.g_client().GetAffecting(GetNodeIDs(in_nodes), in_depth, in_maps)
    End Function

    Private Function GetNodeIDs(ByVal in_nodes As KNDesignMapNodes) As String()
        ' An upper bound of Count - 1 gives an array with one slot per node; an empty collection
        ' gives a zero-length array.
        Dim l_nodeIDs(in_nodes.Count - 1) As String
        Dim l_node As KNDesignMapNode
        Dim l_nodeIndex As Integer = 0

        For Each l_node In in_nodes
            l_nodeIDs(l_nodeIndex) = l_node.ID
            l_nodeIndex += 1
        Next

        Return l_nodeIDs
    End Function

End Class
