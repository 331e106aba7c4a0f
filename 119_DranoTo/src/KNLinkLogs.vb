''' <summary> Class for managing the knowledegement link logs for the system </summary>
Friend Class KNLinkLogs


    Public Sub New()
        'NA
    End Sub

    ''' <summary>
    ''' Asks g_client for every log touching the node's ID and wraps the array in an ArrayList.
    ''' </summary>
    Public Function GetLinkLogsForNode(ByVal in_node As KNNode) As ArrayList
        Dim output As KNLinkLog()
        Dim t As String = in_node.ID
        output = g_client.GetLinkLogForNode(t)

        Dim output_array As ArrayList = ConvertArrayToCollection(output)


        Return output_array
    End Function

    ''' <summary>
    ''' The from and to IDs are passed in that order to g_client.GetLinkLogs.
    ''' </summary>
    Public Function GetLinkLogsBetweenNodes(ByVal in_fromNode As KNNode, ByVal in_toNode As KNNode) As ArrayList
        Dim t As String = in_fromNode.ID
        Dim t1 As String = in_toNode.ID
        Dim output As KNLinkLog() = g_client.GetLinkLogs(t, t1)
        Dim output_array As ArrayList = ConvertArrayToCollection(output)

        Return output_array
    End Function

    Friend Function AddLinkLog(ByVal in_log As KNLinkLog) As Boolean
        AddLinkLog = g_client.LogLink(in_log)
    End Function

    ''' <summary>
    ''' Copies the elements in order. A Nothing array makes UBound throw, and the catch turns that
    ''' into an empty list, so callers never receive Nothing.
    ''' </summary>
    Private Function ConvertArrayToCollection(ByVal in_arr As DranoTo.KNLinkLog()) As ArrayList
        Dim output_array As New ArrayList
        Dim i As Integer
        Try
            For i = 0 To UBound(in_arr)
                output_array.Add(in_arr(i))
            Next
        Catch ex As Exception
        End Try

        Return output_array
    End Function
End Class
