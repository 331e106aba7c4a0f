' The members of KNStatuses that the DMX import/export (052) calls, beside KNSystem.vb's: a status by its ID, and
' Add with the "local" flag of KNNodeTypes.Add / KNLinkTypes.Add (local: into the list only, not to the server).
Partial Public Class KNStatuses

    Default Public ReadOnly Property Item(ByVal in_id As String) As KNStatus
        Get
            Return GetStatus(in_id)
        End Get
    End Property

    Public Function Add(ByVal in_status As KNStatus, ByVal local As Boolean) As KNStatus
        If Not local Then Return Add(in_status)
        List.Add(in_status)
        Return in_status
    End Function
End Class
