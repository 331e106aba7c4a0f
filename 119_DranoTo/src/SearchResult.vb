' Turns a search response into client wrapper objects held in three lists: design maps, container
' tree nodes and CPM tree node results. The constructor creates the empty lists, and assigning
' Stub fills them in one pass. The nested CPMTreeNodeSR copies a tree node's fields and gathers
' the nodes of every design map attached to it into one flat list.
Option Strict Off
Option Explicit On
Public Class SearchResult

    Private m_dms As ArrayList
    Private m_containerTreeNodes As ArrayList
    Private m_cpmTreeNodes As ArrayList

    Public ReadOnly Property DesignMaps() As ArrayList
        Get
            DesignMaps = m_dms
        End Get
    End Property

    Public ReadOnly Property ContainerTreeNodes() As ArrayList
        Get
            ContainerTreeNodes = m_containerTreeNodes
        End Get
    End Property

    Public ReadOnly Property CPMTreeNodes() As ArrayList
        Get
            CPMTreeNodes = m_cpmTreeNodes
        End Get
    End Property


    ''' <summary>
    ''' Each assignment appends to the existing lists rather than replacing them, so setting Stub
    ''' twice on one instance holds both results. Each list keeps the order of the matching array in
    ''' value.
    ''' </summary>
    Public WriteOnly Property Stub() As NorteVo.NodeSearchResults
        Set(ByVal value As NorteVo.NodeSearchResults)
            'deal with designmaps first
            Dim knmp As KNDesignMap
            For Each knmps As NorteVo.DesignMap In value.maps
                knmp = New KNDesignMap
                knmp.Stub = knmps
                m_dms.Add(knmp)
            Next

            'construct cpm tree nodes and add their associated nodes
            For Each knCPMTNSR As NorteVo.CPMTreeNodeSR In value.cpmtnSRs
                m_cpmTreeNodes.Add(New CPMTreeNodeSR(knCPMTNSR))
            Next

            'deal with container tree nodes
            Dim knctn As KNContainerTreeNode
            For Each knctns As NorteVo.ContainerTreeNode In value.ctns
                knctn = New KNContainerTreeNode
                knctn.Stub = knctns
                m_containerTreeNodes.Add(knctn)
            Next
        End Set
    End Property

    Public Class CPMTreeNodeSR
        Private m_cpmTreeNode As KNCPMTreeNode
        Private m_nodes As ArrayList

        Public ReadOnly Property CPMTreeNode() As KNCPMTreeNode
            Get
                CPMTreeNode = m_cpmTreeNode
            End Get
        End Property

        Public ReadOnly Property Nodes() As ArrayList
            Get
                Nodes = m_nodes
            End Get
        End Property

        ''' <summary>
        ''' Copies ID, store ID, name and parent ID into a new KNCPMTreeNode, then wraps each design
        ''' map and appends its nodes. For two maps with 3 and 2 nodes, Nodes holds 5 entries, with
        ''' the first map's three coming first.
        ''' </summary>
        Public Sub New(ByVal in_knCPMTreeNodeSR As NorteVo.CPMTreeNodeSR)
            m_cpmTreeNode = New KNCPMTreeNode
            With m_cpmTreeNode
                .ID = in_knCPMTreeNodeSR.ID
                .KnowledgeStoreID = in_knCPMTreeNodeSR.knowledgeStoreID
                .Name = in_knCPMTreeNodeSR.name
                .ParentID = in_knCPMTreeNodeSR.parentID
            End With

            m_nodes = New ArrayList

            'load up design maps with designmapsr given
            For Each knInDm As NorteVo.DesignMap In in_knCPMTreeNodeSR.designMaps
                Dim knOutDm As New KNDesignMap
                knOutDm.Stub = knInDm

                'add its nodes to result list

                For Each nd As KNDesignMapNode In knOutDm.Nodes
                    m_nodes.Add(nd)
                Next
            Next
        End Sub
    End Class


    ''' <summary>
    ''' Creates all three lists up front, so the read-only properties return empty lists rather than
    ''' Nothing before Stub is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_dms = New ArrayList
        m_containerTreeNodes = New ArrayList
        m_cpmTreeNodes = New ArrayList
    End Sub

End Class
