' Holds one KNNode reference, which callers store and later read back as clipboard content.
Option Strict Off
Option Explicit On


Friend Class KNClipBoard
    Private m_node As KNNode

    Public Sub SetClipNode(ByRef in_node As KNNode)
        m_node = in_node
    End Sub

    Public Function GetClipNode() As KNNode
        GetClipNode = m_node
    End Function
End Class
