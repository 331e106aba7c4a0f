''' <summary>
''' Contract for a searchable or modifiable container with a name and root ID. It is bound to a
''' project and exposes a folder tree and queries, and adds, removes and updates KNContainerTreeNode
''' entries.
''' </summary>
Public Interface KNContainer
    ReadOnly Property CanSearch() As Boolean
    ReadOnly Property CanModify() As Boolean
    Sub SetProject(ByRef in_proj As KNProject)
    Property Name() As String
    Property RootID() As String
    Function GetFolderTree() As ArrayList
    Function GetNodes(ByVal in_path As String, ByVal in_containerTreeNodeID As String) As ArrayList
    Function QueryNodes() As ArrayList
    Function AddTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As KNContainerTreeNode
    Function RemoveTreeNode(ByVal in_containerTreeNode As KNContainerTreeNode) As Boolean
    Function UpdateTreeNode(ByVal in_node As KNContainerTreeNode) As KNContainerTreeNode
End Interface
