' Converts a CPM tree node between its public fields and the web service type
' DranoTo.NorteVo.CPMTreeNode, copying all four values in each direction.
Imports System.Web.Services.Protocols


<CLSCompliant(True)> _
Public Class KNCPMTreeNode

    Public ID As String
    Public Name As String
    Public KnowledgeStoreID As String
    Public ParentID As String

    Friend Property Stub() As DranoTo.NorteVo.CPMTreeNode
        Get
            Dim cpmNode As New DranoTo.NorteVo.CPMTreeNode
            cpmNode.parentID = ParentID
            ' Only outgoing names pass through StripControlChar; a name read back in is stored
            ' unchanged.
            cpmNode.name = StripControlChar(Name)
            cpmNode.knowledgeStoreID = KnowledgeStoreID
            cpmNode.ID = ID
            Return cpmNode
        End Get
        Set(ByVal value As DranoTo.NorteVo.CPMTreeNode)
            With value
                ParentID = .parentID
                Name = .name
                KnowledgeStoreID = .knowledgeStoreID
                ID = .ID
            End With
        End Set
    End Property

End Class
